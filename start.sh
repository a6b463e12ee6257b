#!/usr/bin/env bash
# One command per program: builds what is not built yet, starts what the program needs and is not
# running yet (a port that already answers is left as it is), runs the program in the foreground
# with the arguments given and stops what it started when the program ends.
#   bash start.sh edkb04                  the service, under mono-service in its folder; Ctrl-C or
#                                         SIGTERM stops it through OnStop
#   bash start.sh runmqdnm [options]      e.g. -m QM1 -q MONITOR.QUEUE -a 003_runmqdnm/example/bin/Release/net48/example.dll
#   bash start.sh xamonitor [options]     e.g. -n '127.0.0.1(1414)' -c SYSTEM.DEF.SVRCONN -m QM1
# All three need the queue manager stand-in QM1 on 1414; edkb04 also PostgreSQL with the edoka
# database (made from 002_EDKB04/sql/edoka.sql when it does not exist yet) and the SQL Server
# stand-in on 1433. test.sh starts its services with the functions below.
cd "$(dirname "${BASH_SOURCE[0]}")"
export MONO_IOMAP=all
qm=stubs/QueueManager/bin/Release/net10.0/QueueManager.dll
sqlserver=stubs/SqlServer/bin/Release/net10.0/SqlServer.dll
pids=()
pgstarted=

stop_started() {
  [ ${#pids[@]} -gt 0 ] && kill "${pids[@]}" 2>/dev/null
  [ -n "$pgstarted" ] && pg_ctlcluster "$pgversion" "$pgcluster" stop
}
trap stop_started EXIT

# Builds Systems.sln unless every file named is there
build() {
  for file in "$@"; do
    [ -e "$file" ] || { dotnet build Systems.sln -c Release -nologo -v q || exit 1; return; }
  done
}

port_open() { (echo >/dev/tcp/127.0.0.1/$1) 2>/dev/null; }
wait_port() { for _ in $(seq 100); do port_open $1 && return; sleep 0.2; done; echo "port $1 did not open"; exit 1; }

# Starts a stand-in (dotnet and its arguments) unless its port answers already
start_standin() {
  local port=$1; shift
  port_open $port && return
  dotnet "$@" & pids+=($!)
  wait_port $port
}
start_queue_manager() { start_standin $2 $qm $1 $2; }
start_sql_server() { start_standin 1433 $sqlserver; }

# Starts PostgreSQL and makes the login and the database edoka; the schema is loaded into a new
# database, or with "anew" always (edoka.sql drops what it makes).
start_postgres() {
  read -r pgversion pgcluster _ pgstatus _ < <(pg_lsclusters -h | head -1)
  if [ "$pgstatus" != online ]; then
    pg_ctlcluster "$pgversion" "$pgcluster" start || exit 1
    pgstarted=1
  fi
  runuser -u postgres -- psql -qc "create role edoka login password 'edoka'" 2>/dev/null
  if runuser -u postgres -- psql -qc "create database edoka owner edoka" 2>/dev/null || [ "${1:-}" = anew ]; then
    PGPASSWORD=edoka PGOPTIONS='-c client_min_messages=warning' \
      psql -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -U edoka -d edoka -f 002_EDKB04/sql/edoka.sql || exit 1
  fi
}

[ "${BASH_SOURCE[0]}" = "$0" ] || return 0

program=${1:-}
shift
export MQSERVER='SYSTEM.DEF.SVRCONN/TCP/127.0.0.1(1414)'
case "$program" in
  edkb04)
    build 002_EDKB04/bin/Release/EDKB04.exe $qm $sqlserver
    start_postgres
    start_queue_manager QM1 1414
    start_sql_server
    cd 002_EDKB04/bin/Release
    # In the background it ignores Ctrl-C; the trap stops it with SIGTERM, which runs OnStop.
    mono-service -d:"$PWD" --no-daemon EDKB04.exe "$@" & service=$!
    trap 'kill -TERM $service 2>/dev/null' INT TERM
    while kill -0 $service 2>/dev/null; do wait $service; done
    wait $service
    ;;
  runmqdnm)
    build 003_runmqdnm/bin/Release/net48/runmqdnm.exe 003_runmqdnm/example/bin/Release/net48/example.dll $qm
    start_queue_manager QM1 1414
    mono 003_runmqdnm/bin/Release/net48/runmqdnm.exe "$@"
    ;;
  xamonitor)
    build 004_IBMWMQNmqi/bin/Release/net48/WmqDotnetXAMonitor.exe $qm
    start_queue_manager QM1 1414
    mono 004_IBMWMQNmqi/bin/Release/net48/WmqDotnetXAMonitor.exe "$@"
    ;;
  *)
    echo "Usage: bash start.sh edkb04|runmqdnm|xamonitor [arguments]" >&2
    exit 2
    ;;
esac
