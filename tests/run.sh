#!/usr/bin/env bash
# Builds F24 and its tests and runs them under Xvfb. Run from the checkout, as root.
set -euo pipefail
cd "$(dirname "$0")/.."
bash setup.sh
dotnet build tests/F24.Tests/F24.Tests.vbproj
MONO_IOMAP=all LANG=it_IT.UTF-8 xvfb-run -a -s "-screen 0 1280x1024x24" mono tests/F24.Tests/bin/Debug/net48/F24.Tests.exe
