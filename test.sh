#!/usr/bin/env bash
# Installs what is missing (mono-complete, xvfb, xauth), builds everything and runs all tests
# under Xvfb.
set -euo pipefail
cd "$(dirname "$0")"
missing=""
for package in mono-complete xvfb xauth; do
  dpkg -s "$package" >/dev/null 2>&1 || missing="$missing $package"
done
if [ -n "$missing" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing >/dev/null
fi
dotnet build FileMover.sln -nologo -v q -clp:ErrorsOnly
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
MONO_IOMAP=all xvfb-run -a -s "-screen 0 1280x1024x24" mono "$runner" tests/bin/Debug/net48/Tests.exe -parallel none -noshadow "$@"
