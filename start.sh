#!/usr/bin/env bash
# Builds and starts the program with the stand-ins of stubs/: the USB driver stand-in (build/libFTD2XX.DLL.so) and
# stubs/devices.py, the readers, LED signs and desk reader behind it. This terminal then takes devices.py's commands
# (card R NUMBER, key R CODE, desk NUMBER). Without a display the window runs on Xvfb display :99.
set -euo pipefail
cd "$(dirname "$0")"
if ! command -v mono >/dev/null || ! command -v Xvfb >/dev/null || ! command -v socat >/dev/null; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete xvfb xauth socat >/dev/null
fi
mkdir -p build
gcc -shared -fPIC -O2 -o build/libFTD2XX.DLL.so stubs/ftd2xx.c
gcc -shared -fPIC -o build/libptyshim.so stubs/ptyshim.c -ldl
dotnet build src/RFIDterminal.vbproj -o build/app -nologo -v q
export MONO_IOMAP=all LD_LIBRARY_PATH=$PWD/build
export FTD2XX_DEVICES="${FTD2XX_DEVICES:-SELTATRO RFID,00000002,7001;SELTATRO RFID,00000010,7002}"
pids=""
trap 'kill $pids 2>/dev/null' EXIT
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :99 -screen 0 1024x768x24 & pids="$!"
  export DISPLAY=:99
  sleep 1
fi
LD_PRELOAD=$PWD/build/libptyshim.so mono build/app/RFIDterminal.exe & pids="$pids $!"
python3 stubs/devices.py --bus-port 7001 --desk-port 7002
