#!/usr/bin/env bash
# Builds every part and runs every test under Mono: bash build.sh
set -euo pipefail
cd "$(dirname "$0")"
dotnet build All.slnx -c Release -nologo
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
export MONO_IOMAP=all
XDG_CONFIG_HOME="$(mktemp -d)"
export XDG_CONFIG_HOME
shopt -s nullglob
for t in tests/*/bin/Release/net48/*.Tests.dll; do
  xvfb-run -a mono "$runner" "$t" -noshadow
done
