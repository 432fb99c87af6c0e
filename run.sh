#!/usr/bin/env bash
# The start command: sets up, then runs H0131MT once under Mono with the settings in src/INI.
set -euo pipefail
cd "$(dirname "$0")"
./setup.sh
mkdir -p /var/lib/h0131mt/LOG /var/lib/h0131mt/FTP
cd src/bin/Release/net48
MONO_IOMAP=all LANG=C.UTF-8 exec xvfb-run -a mono H0131MT.exe
