#!/bin/bash
# Builds the launcher, the stand-in WRICH and the libraries, lays them out under ROOT
# (default /tmp/sssm, lower case) and starts ROOT/SSSM.exe under Mono and Xvfb.
set -e
cd "$(dirname "$0")"
root=${1:-/tmp/sssm}
bin=$(mktemp -d)
trap 'rm -rf "$bin"' EXIT
for p in 002_SSSM/src/SSSM.vbproj stubs/WRICH/WRICH.vbproj 008_libLog/src/libLog.vbproj 003_PCLASS_C001/src/PCLASS_C001.vbproj; do
  dotnet build "$p" -o "$bin" -nologo -v q >/dev/null
done
bash tests/layout.sh "$root" "$bin"
cd "$root"
MONO_IOMAP=all xvfb-run -a mono "$root/SSSM.exe"
