#!/usr/bin/env bash
# Starts GALROVIK with what it needs from stubs/: the SQL Server stand-in and the LINE Notify
# stand-in on the loopback address, and the program itself under mono (under Xvfb with the icewm
# window manager and tray when there is no display). Settings that are not saved yet are written to the registry under data/registry.
set -euo pipefail
cd "$(dirname "$0")/.."
bash scripts/setup.sh
top=$(pwd)
data="$top/data"
sql_port=${GALROVIK_SQL_PORT:-14330}
line_port=${GALROVIK_LINE_PORT:-18090}
device_port=${GALROVIK_DEVICE_PORT:-8081}
sql_password=${GALROVIK_SQL_PASSWORD:-Stand-in#1}
export MONO_IOMAP=all MONO_REGISTRY_PATH=${MONO_REGISTRY_PATH:-$data/registry}
export MONO_EVENTLOG_TYPE=${MONO_EVENTLOG_TYPE:-local:$data/eventlog}
mkdir -p "$data"

# regset KEY NAME VALUE: sets a string value of a LocalMachine key in mono's registry files.
regset() {
  local dir="$MONO_REGISTRY_PATH/LocalMachine/$(echo "$1" | tr 'A-Z\\' 'a-z/')"
  mkdir -p "$dir"
  python3 - "$dir/values.xml" "$2" "$3" <<'PY'
import os, sys, xml.etree.ElementTree as ET
path, name, value = sys.argv[1:]
root = ET.parse(path).getroot() if os.path.exists(path) else ET.Element('values')
for old in root.findall('value'):
    if old.get('name') == name:
        root.remove(old)
ET.SubElement(root, 'value', name=name, type='string').text = value
ET.ElementTree(root).write(path, encoding='utf-8')
PY
}
haskey() { [ -f "$MONO_REGISTRY_PATH/LocalMachine/$(echo "$1" | tr 'A-Z\\' 'a-z/')/values.xml" ]; }

if ! haskey 'Software\Tiger\ZK'; then
  regset 'Software\Tiger\ZK' ServerName "127.0.0.1,$sql_port"
  regset 'Software\Tiger\ZK' DatabaseName GALROVIK
  regset 'Software\Tiger\ZK' UserID sa
  regset 'Software\Tiger\ZK' Password "$sql_password"
fi
if ! haskey 'Software\Ixdenex\ZK'; then
  regset 'Software\Ixdenex\ZK' IP 127.0.0.1
  regset 'Software\Ixdenex\ZK' Port "$device_port"
  regset 'Software\Ixdenex\ZK' MaxLis 100
fi
if ! haskey 'Software\Tiger\LineNotify'; then
  regset 'Software\Tiger\LineNotify' ServerName "127.0.0.1,$sql_port"
  regset 'Software\Tiger\LineNotify' DatabaseName GALROVIK
  regset 'Software\Tiger\LineNotify' UserID sa
  regset 'Software\Tiger\LineNotify' Password "$sql_password"
  regset 'Software\Tiger\LineNotify' NotifyURL "http://127.0.0.1:$line_port/api/notify"
fi

pids=()
trap 'kill "${pids[@]}" 2>/dev/null || true' EXIT
mono stubs/SqlServerStandIn/bin/Debug/net48/SqlServerStandIn.exe "$sql_port" "$data/sql" sa "$sql_password" src/Schema.sql > "$data/sql-standin.log" 2>&1 &
pids+=($!)
mono stubs/LineNotifyStandIn/bin/Debug/net48/LineNotifyStandIn.exe "$line_port" "$data/line-messages.txt" > "$data/line-standin.log" 2>&1 &
pids+=($!)
if [ -z "${DISPLAY:-}" ]; then
  export DISPLAY=:${GALROVIK_XVFB_DISPLAY:-99}
  Xvfb "$DISPLAY" -screen 0 1280x1024x24 > "$data/xvfb.log" 2>&1 &
  pids+=($!)
  sleep 1
  icewm > "$data/icewm.log" 2>&1 &
  pids+=($!)
fi
sleep 1
echo "SQL Server stand-in on 127.0.0.1:$sql_port, LINE Notify stand-in on 127.0.0.1:$line_port, display $DISPLAY"
mono src/bin/Debug/net48/GALROVIK.exe
