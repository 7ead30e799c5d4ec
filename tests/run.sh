#!/usr/bin/env bash
# Builds the program, the stand-ins of stubs/ and the tests, starts what the tests need (MariaDB, a
# display) and runs every test. Usage: bash tests/run.sh [extra xunit.console arguments, e.g. -class Name]
set -euo pipefail
cd "$(dirname "$0")/.."
if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null || ! command -v socat >/dev/null || ! command -v mysqld >/dev/null; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete xvfb xauth socat mariadb-server >/dev/null
fi
service mariadb start >/dev/null || service mysql start >/dev/null
mysql -e "CREATE DATABASE IF NOT EXISTS rfid_test; CREATE USER IF NOT EXISTS 'rfid'@'localhost' IDENTIFIED BY 'rfid'; GRANT ALL ON rfid_test.* TO 'rfid'@'localhost';"
mkdir -p build
gcc -shared -fPIC -O2 -o build/libFTD2XX.DLL.so stubs/ftd2xx.c
gcc -shared -fPIC -o build/libptyshim.so stubs/ptyshim.c -ldl
dotnet build tests/RFIDterminal.Tests.vbproj -o build/tests -nologo -v q
runner=$(find "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3" -name xunit.console.exe -path '*net48*' | head -1)
export RFID_REPO=$PWD RFID_PORT_BASE=${RFID_PORT_BASE:-7100} MONO_IOMAP=all LD_LIBRARY_PATH=$PWD/build
base=$RFID_PORT_BASE
export FTD2XX_DEVICES="SELTATRO RFID,00000002,$((base + 1));SELTATRO RFID,00000010,$((base + 2));SELTATRO RFID,00000005,$((base + 5))"
export HOME=$(mktemp -d)   # the program's settings and folders start empty
status=0
rm -f build/results.xml
LD_PRELOAD=$PWD/build/libptyshim.so xvfb-run -a -n $((base / 100)) mono "$runner" build/tests/RFIDterminal.Tests.dll -noshadow -xml build/results.xml "$@" || status=$?
python3 - <<'PY'
import xml.etree.ElementTree as ET
a = ET.parse("build/results.xml").getroot().find("assembly")
print("tests: %s passed, %s failed" % (a.get("passed"), int(a.get("failed")) + int(a.get("errors", 0))))
PY
exit $status
