#!/usr/bin/env bash
# Starts what the parts talk to, all on 127.0.0.1: MariaDB with db/enrollment.sql, the SQL Server
# stand-in (port 14330), an FTP server (port 2121, user tester, password secret), and xsp4 for
# 008_PriviRex (port 18080) and the 001 example page (port 18081). Run folder: $RUN (logs, FTP root,
# event log). "services.sh stop" ends them.
set -euo pipefail
cd "$(dirname "$0")/.."
RUN=${RUN:-/tmp/suite-run}
if [ "${1:-start}" = stop ]; then
    for pid in "$RUN"/*.pid; do [ -f "$pid" ] && kill "$(cat "$pid")" 2>/dev/null || true; rm -f "$pid"; done
    exit 0
fi
mkdir -p "$RUN/ftp" "$RUN/eventlog"
service mariadb start >/dev/null
mysql -uroot -e "CREATE DATABASE IF NOT EXISTS enrollment;
    CREATE USER IF NOT EXISTS 'privirex'@'localhost' IDENTIFIED BY 'privirex';
    GRANT ALL ON enrollment.* TO 'privirex'@'localhost';"
mysql -uroot enrollment < db/enrollment.sql
start() { name=$1; shift; nohup "$@" > "$RUN/$name.log" 2>&1 & echo $! > "$RUN/$name.pid"; }
start sqlserver dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll 14330 \
    "Server=127.0.0.1;Database=enrollment;User ID=privirex;Password=privirex"
start ftp /usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p 2121 -u tester -P secret -d "$RUN/ftp" -w
export MONO_EVENTLOG_TYPE="local:$RUN/eventlog"
start web xsp4 --address 127.0.0.1 --port 18080 --root 008_PriviRex/src --nonstop
start example xsp4 --address 127.0.0.1 --port 18081 --root 001_TallaTix/example --nonstop
for port in 14330 2121 18080 18081; do
    for i in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null && break; sleep 0.2; done
done
