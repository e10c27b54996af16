#!/usr/bin/env bash
# Builds the program, starts the two device stand-ins from stubs/ on this machine's ports 4001 (SmaFinger
# reader) and 4002 (Mifare reader with its card), then the program under Mono. Extra arguments go to the
# SmaFinger reader stand-in (for example --model PGM-T1133). Stand-ins stop when the program ends.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build -v q -nologo src/SmaFingerDemo/SmaFingerDemo.vbproj >/dev/null
dotnet build -v q -nologo stubs/SmaFingerReader/SmaFingerReader.vbproj >/dev/null
dotnet build -v q -nologo stubs/MifareReader/MifareReader.vbproj >/dev/null
mkfifo -m 600 "${TMPDIR:-/tmp}/smafinger.$$.in" "${TMPDIR:-/tmp}/mifare.$$.in"
exec 3<>"${TMPDIR:-/tmp}/smafinger.$$.in" 4<>"${TMPDIR:-/tmp}/mifare.$$.in"
echo "SmaFinger stand-in input: ${TMPDIR:-/tmp}/smafinger.$$.in  Mifare stand-in input: ${TMPDIR:-/tmp}/mifare.$$.in"
mono stubs/SmaFingerReader/bin/Debug/net48/SmaFingerReader.exe --port 4001 "$@" <&3 &
finger=$!
mono stubs/MifareReader/bin/Debug/net48/MifareReaderStandIn.exe --port 4002 --card "${TMPDIR:-/tmp}/smafinger-card.bin" <&4 &
mifare=$!
trap 'kill $finger $mifare 2>/dev/null; rm -f "${TMPDIR:-/tmp}/smafinger.$$.in" "${TMPDIR:-/tmp}/mifare.$$.in"' EXIT
sleep 1
mono src/SmaFingerDemo/bin/Debug/net48/SmaFingerDemo.exe
