#!/usr/bin/env bash
# Installs the Debian packages that are missing, then builds the program and both stand-ins.
set -euo pipefail
cd "$(dirname "$0")"
pacotes="mono-devel libmono-system-windows-forms4.0-cil libmono-system-xml-linq4.0-cil xvfb xauth libcurl4-openssl-dev"
if ! dpkg -s $pacotes >/dev/null 2>&1; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y --no-install-recommends $pacotes
fi
gcc -shared -fPIC -O2 -o stubs/dms_nfse/libdms_nfse.so stubs/dms_nfse/dms_nfse.c -lcurl
dotnet build -nologo -v q -clp:ErrorsOnly src/WindowsApplication1.vbproj
dotnet build -nologo -v q -clp:ErrorsOnly stubs/LoteRps/LoteRps.vbproj
