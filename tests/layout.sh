#!/bin/bash
# Builds the start layout: ROOT/SSSM.exe, ROOT/wrich.config (DISK=DiskA, the FTP account),
# ROOT/ydsale.mdb (empty: SQLite opens it as an empty database), ROOT/diska/wrich.exe (the
# stand-in stubs/WRICH) and the built libraries in ROOT/diska; ROOT/diska/example.exe and
# ROOT/expand.exe (stubs/expand) when BINDIR has them.
# ROOT must be a lower-case path: the launcher lower-cases the path it starts.
# Usage: bash layout.sh ROOT BINDIR   (BINDIR holds SSSM.exe, WRICH.exe and the libraries)
set -e
root=$1; bin=$2
mkdir -p "$root/diska"
cp "$bin/SSSM.exe" "$root/SSSM.exe"
cp "$bin/WRICH.exe" "$root/diska/wrich.exe"
[ ! -f "$bin/example.exe" ] || cp "$bin/example.exe" "$root/diska/"
# the self-update starts expand.exe from the working folder: Mono finds it there when executable
[ ! -f "$bin/expand.exe" ] || install -m 755 "$bin/expand.exe" "$root/expand.exe"
for f in "$bin"/*.dll; do
  case "$(basename "$f")" in xunit*|Tests.dll) ;; *) cp "$f" "$root/diska/" ;; esac
done
cat > "$root/wrich.config" <<'XML'
<?xml version="1.0" encoding="utf-8"?>
<configuration>
  <appSettings>
    <add key="DISK" value="DiskA" />
    <add key="FtpUser" value="ftpuser" />
    <add key="FtpPassword" value="&lt;FTP_PASSWORD&gt;" />
  </appSettings>
</configuration>
XML
[ -e "$root/ydsale.mdb" ] || : > "$root/ydsale.mdb"
