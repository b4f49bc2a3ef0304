#!/usr/bin/env bash
# Builds every part and runs every test under Mono: bash build.sh
set -euo pipefail
cd "$(dirname "$0")"
dotnet build All.slnx -c Release -nologo
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
export MONO_IOMAP=all
XDG_CONFIG_HOME="$(mktemp -d)"
export XDG_CONFIG_HOME
# Mono keeps the file dialogs' last folder under the home folder: each run starts with none.
HOME="$(mktemp -d)"
export HOME
shopt -s nullglob
for t in tests/*/bin/Release/net48/*.Tests.dll; do
  timeout 1200 xvfb-run -a mono "$runner" "$t" -noshadow
done
