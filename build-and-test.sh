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
for project in 001_CRMExtForACT/tests 001_CRMExtForACT/example 002_PluginSearchDatev/tests 002_PluginSearchDatev/example; do
  dotnet build "$project" -v q -nologo || exit 1
done
# Part 002 is 32-bit: Debian's i386 (armhf on arm64) Mono, unpacked into .mono32 beside the
# installed one, with a copy of its config that maps the Windows DLLs to the stand-in.
case $(dpkg --print-architecture) in
  arm64) foreign=armhf cc=arm-linux-gnueabihf-gcc compiler=gcc-arm-linux-gnueabihf ;;
  *) foreign=i386 cc="gcc -m32" compiler=gcc-multilib ;;
esac
m32=$PWD/.mono32
if [ ! -x "$m32/usr/bin/mono-sgen" ]; then
  dpkg --add-architecture $foreign && apt-get update -q &&
  DEBIAN_FRONTEND=noninteractive apt-get install -y -q libc6:$foreign zlib1g:$foreign libgssapi-krb5-2:$foreign $compiler &&
  mkdir -p "$m32/debs" && (cd "$m32/debs" && apt-get download mono-runtime-sgen:$foreign mono-runtime-common:$foreign) &&
  for deb in "$m32"/debs/*.deb; do dpkg -x "$deb" "$m32"; done || exit 1
fi
$cc -shared -fPIC -O1 -o "$m32/libwin32.so" stubs/win32/win32.c || exit 1
{ sed -e "s|\$mono_libdir/|$m32/usr/lib/|" -e '/msvcrt/d' -e '/gdi32/d' -e '/"i:kernel32.dll"/,/<\/dllmap>/d' \
      -e '/<\/configuration>/d' /etc/mono/config
  sed "s|STUB|$m32/libwin32.so|" stubs/win32/dllmap.xml
  echo '</configuration>'; } > "$m32/config"
export MONO32="env MONO_CONFIG=$m32/config $m32/usr/bin/mono-sgen"

runner=~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console
log=$(mktemp)
xvfb-run -a mono "$runner.exe" 001_CRMExtForACT/tests/bin/Debug/net48/CRMExtForACT.Tests.dll | tee -a "$log"
$MONO32 "$runner.x86.exe" 002_PluginSearchDatev/tests/bin/Debug/net48/PluginSearchDatev.Tests.dll | tee -a "$log"
awk '/Total: [0-9]+, Errors/ { gsub(",", ""); t += $3; e += $5; f += $7; s += $9 }
     END { printf "%d passed, %d failed\n", t - e - f - s, e + f; exit (e + f > 0 || t == 0) }' "$log"
