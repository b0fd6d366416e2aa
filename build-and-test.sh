#!/usr/bin/env bash
# Installs what this machine lacks (apt-get, NuGet), builds every part and runs every test.
# The last line it prints is "N passed, N failed", summed over the parts.
set -uo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1
need=()
command -v mono >/dev/null || need+=(mono-complete)
command -v xvfb-run >/dev/null || need+=(xvfb xauth)
if [ ${#need[@]} -gt 0 ]; then
  apt-get update -q && DEBIAN_FRONTEND=noninteractive apt-get install -y -q "${need[@]}" || exit 1
fi
for project in 001_CRMExtForACT/tests 001_CRMExtForACT/example 002_PluginSearchDatev/src; do
  dotnet build "$project" -v q -nologo || exit 1
done
runner=~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
log=$(mktemp)
xvfb-run -a mono "$runner" 001_CRMExtForACT/tests/bin/Debug/net48/CRMExtForACT.Tests.dll | tee -a "$log"
awk '/Total: [0-9]+, Errors/ { gsub(",", ""); t += $3; e += $5; f += $7; s += $9 }
     END { printf "%d passed, %d failed\n", t - e - f - s, e + f; exit (e + f > 0 || t == 0) }' "$log"
