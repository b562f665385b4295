#!/bin/bash
# Builds the launcher, the stand-in WRICH, bizSpxx.pub with every library and the library's
# example, lays them out under ROOT (default /tmp/sssm, lower case) and starts ROOT/SSSM.exe under
# Mono and Xvfb; with "example" as the second argument it runs the example from ROOT/diska instead.
set -e
cd "$(dirname "$0")"
root=${1:-/tmp/sssm}
bin=$(mktemp -d)
trap 'rm -rf "$bin"' EXIT
for p in SSSM/src/SSSM.vbproj stubs/WRICH/WRICH.vbproj stubs/expand/expand.vbproj bizSpxx.pub/example/example.vbproj; do
  dotnet build "$p" -o "$bin" -nologo -v q >/dev/null
done
bash tests/layout.sh "$root" "$bin"
export MONO_IOMAP=all LANG=C.UTF-8
if [ "${2:-}" = example ]; then
  cd "$root/diska"
  mono example.exe
else
  cd "$root"
  xvfb-run -a mono "$root/SSSM.exe"
fi
