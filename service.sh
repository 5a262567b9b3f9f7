#!/usr/bin/env bash
# Runs the service (ESService) under mono-service against the stand-in.
#   ./service.sh start [server]  builds, writes the server name (default localhost; "" removes the
#                                registry key) into Mono's registry, lays a fresh copy of the seed
#                                into run/service-data and starts the service
#   ./service.sh stop            SIGTERM: mono-service runs the service's OnStop
#   ./service.sh log             the event log (run/eventlog), oldest entry first
set -eu
cd "$(dirname "$0")"
run=$PWD/run lock=$PWD/run/service.lock logs=$PWD/run/eventlog
# The key the service opens, read out of its source; Mono keeps it lower-cased under /etc/mono/registry.
key=$(sed -n 's/.*OpenSubKey("\([^"]*\)").*/\1/p' ESService/ESService.vb)
reg="/etc/mono/registry/LocalMachine/$(printf %s "$key" | tr 'A-Z\\' 'a-z/')"
running() { [ -s "$lock" ] && kill -0 "$(cat "$lock")" 2>/dev/null; }
count() { ls "$logs"/Application/*.log 2>/dev/null | wc -l; }
# Entries after the first $1: time and message (without the NUL that Mono stores after each message).
log() {
  ls -v "$logs"/Application/*.log 2>/dev/null | tail -n +$(($1 + 1)) | xargs -r -d '\n' awk 'FNR == 1 { p = 0 }
    /^TimeGenerated:/ { t = $2 } p { print substr(t, 1, 4) "-" substr(t, 5, 2) "-" substr(t, 7, 2) " " substr(t, 9, 2) ":" substr(t, 11, 2) ":" substr(t, 13, 2) "  " $0 }
    /^ReplacementStrings:/ { p = 1 }' | tr -d '\000'
}
case "${1:-}" in
start)
  running && { echo "already running, pid $(cat "$lock")"; exit 1; }
  dotnet build ESService/ESService.vbproj -nologo -v q
  server=${2-localhost}
  if [ -n "$server" ]; then
    mkdir -p "$reg"
    printf '<values>\n<value name="DBServer"\ntype="string">%s</value>\n</values>\n' \
      "$(printf %s "$server" | sed 's/&/\&amp;/g; s/</\&lt;/g')" >"$reg/values.xml"
  else
    rm -rf "$reg"
  fi
  rm -rf "$run/service-data" "$lock"
  mkdir -p "$logs"
  cp -r stubs/data "$run/service-data"
  n=$(count)
  ES_DATA_DIR=$run/service-data MONO_EVENTLOG_TYPE=local:$logs \
    mono-service -l:"$lock" -d:"$run" "$PWD"/ESService/bin/Debug/net48/ESService.exe
  for i in $(seq 100); do [ "$(count)" -gt "$n" ] && break; sleep 0.2; done
  sleep 0.5
  running || { echo "the service did not start"; exit 1; }
  echo "started, pid $(cat "$lock")"
  log "$n"
  ;;
stop)
  running || { echo "not running"; exit 1; }
  n=$(count) pid=$(cat "$lock")
  kill -TERM "$pid"
  while kill -0 "$pid" 2>/dev/null; do sleep 0.2; done
  echo stopped
  log "$n"
  ;;
log) log 0 ;;
*) echo "usage: $0 start [server] | stop | log" >&2; exit 2 ;;
esac
