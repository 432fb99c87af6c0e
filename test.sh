#!/usr/bin/env bash
# The test command: sets up, then runs the xunit tests; each runs the built program as its own process.
set -euo pipefail
cd "$(dirname "$0")"
CONFIGURATION=Debug ./setup.sh
xvfb-run -a dotnet test tests/H0131MT.Tests -nologo
