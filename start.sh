#!/usr/bin/env bash
# Builds, then starts the AutoCAD stand-in with bin/PELROTOR.dll loaded; it reads command lines from
# standard input. The FTP and elevation stand-ins run on 127.0.0.1 meanwhile, and the settings XFTP
# and XALT (HKCU\Software\VALNERO) point at them.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build src/PELROTOR.vbproj -nologo -v q "-clp:ErrorsOnly;NoSummary" >&2
export COMPUTERNAME=${COMPUTERNAME:-$(hostname | tr a-z A-Z)} USERNAME=${USERNAME:-$(id -un)}
export TEMP=${TEMP:-${TMPDIR:-/tmp}} MONO_IOMAP=all
run=$(mktemp -d)
mkdir -p "$run"/ftp/{DADOSINS,DADOSINS000,DADOSINSVIR,DADOSTXT}
/usr/bin/python3 stubs/ftpd.py "$run/ftp" > "$run/ftp.port" &
python3 stubs/elevation.py > "$run/elevation.port" &
trap 'kill $(jobs -p)' EXIT
until [ -s "$run/ftp.port" ] && [ -s "$run/elevation.port" ]; do sleep 0.1; done
python3 - "ftp://127.0.0.1:$(cat "$run/ftp.port")/" "http://127.0.0.1:$(cat "$run/elevation.port")/elevation/xml" <<'EOF'
import os, sys, xml.etree.ElementTree as ET
path = os.path.expanduser('~/.mono/registry/CurrentUser/software/valnero/values.xml')
os.makedirs(os.path.dirname(path), exist_ok=True)
values = ET.parse(path).getroot() if os.path.exists(path) else ET.Element('values')
for name, value in (('XFTP', sys.argv[1]), ('XALT', sys.argv[2])):
    node = values.find("value[@name='%s']" % name)
    if node is None:
        node = ET.SubElement(values, 'value', name=name, type='string')
    node.text = value
ET.ElementTree(values).write(path)
EOF
echo "FTP server folder: $run/ftp" >&2
if [ -n "${DISPLAY:-}" ]; then
  mono bin/AutoCAD.exe bin/PELROTOR.dll
else
  xvfb-run -a mono bin/AutoCAD.exe bin/PELROTOR.dll
fi
