#!/usr/bin/env bash
# ./run.sh        builds the program and starts it under Mono, with the stand-ins of stubs/
# ./run.sh test   builds the program and its tests, and runs the tests under Mono
set -euo pipefail
cd "$(dirname "$0")"
packages=${NUGET_PACKAGES:-$HOME/.nuget/packages}
dotnet build "$([ "${1:-}" = test ] && echo tests || echo src)" -nologo -v q
[ -d stubs/node_modules ] || (cd stubs && npm ci --no-audit --no-fund)
trap 'kill $(jobs -p) 2>/dev/null' EXIT
node stubs/labelary.js 8089 &
until (echo > /dev/tcp/127.0.0.1/8089) 2>/dev/null; do sleep 0.2; done
export http_proxy=http://127.0.0.1:8089
if [ "${1:-}" = test ]; then
  # A fresh HOME with a Desktop keeps Mono's file dialogs clear of folders saved by earlier runs.
  export HOME=$(mktemp -d) && mkdir "$HOME/Desktop"
  xvfb-run -a mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" tests/bin/Debug/net48/createLabelsFromFilesX32.Tests.dll
else
  node stubs/printer.js printer-jobs &
  display=(); [ -n "${DISPLAY:-}" ] || display=(xvfb-run -a)
  "${display[@]}" mono src/bin/Debug/net48/createLabelsFromFilesX32.exe
fi
