#!/usr/bin/env bash
# Starts the program on the caller's DISPLAY, with the service stand-in on 127.0.0.1:8080 keeping
# its lots in the store file given (stubs/LoteRps/lotes.xml when none is), and stops the service
# when the window closes. Builds what is missing first.
set -euo pipefail
cd "$(dirname "$0")"
[ -f stubs/dms_nfse/libdms_nfse.so ] && [ -f src/bin/Debug/net48/WindowsApplication1.exe ] &&
    [ -f stubs/LoteRps/bin/Debug/net48/LoteRps.exe ] || ./build.sh
mono stubs/LoteRps/bin/Debug/net48/LoteRps.exe 8080 "${1:-stubs/LoteRps/lotes.xml}" &
servico=$!
trap 'kill $servico' EXIT
LD_LIBRARY_PATH=$PWD/stubs/dms_nfse DMS_NFSE_SERVIDOR=127.0.0.1:8080 mono src/bin/Debug/net48/WindowsApplication1.exe
