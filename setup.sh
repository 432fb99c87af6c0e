#!/usr/bin/env bash
# Installs what H0131MT needs (Debian's packages), starts MariaDB when it is not running, creates the
# database h0131mt, its user and the schema when absent, and builds the program (CONFIGURATION, default Release).
set -euo pipefail
cd "$(dirname "$0")"
packages="mono-devel libmono-system-windows-forms4.0-cil mariadb-server xvfb xauth fonts-droid-fallback"
missing=$(for p in $packages; do dpkg -s "$p" >/dev/null 2>&1 || echo "$p"; done)
if [ -n "$missing" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing >/dev/null
fi
mariadb-admin ping >/dev/null 2>&1 || service mariadb start >/dev/null
mariadb <<'SQL'
CREATE DATABASE IF NOT EXISTS h0131mt;
CREATE USER IF NOT EXISTS 'h0131mt'@'localhost' IDENTIFIED BY 'h0131mt';
GRANT ALL ON `h0131mt%`.* TO 'h0131mt'@'localhost';
SQL
mariadb h0131mt < src/H0131MT.sql
dotnet build src -c "${CONFIGURATION:-Release}" -nologo -v q -clp:ErrorsOnly
