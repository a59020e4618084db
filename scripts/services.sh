#!/usr/bin/env bash
# Starts what the parts talk to, all on 127.0.0.1: MariaDB with db/enrollment.sql, the SQL Server
# stand-in (port 14330), an FTP server (port 2121, user tester, password secret), and Mono's ASP.NET
# for 008_PriviRex (port 18080) and the 001 example page (port 18081). Debian's xsp4 can't start on
# Mono 6.8 (its server classes need TLS types that Mono.Security no longer has), so the pages run in
# Debian's fastcgi-mono-server4 behind nginx. Run folder: $RUN (logs, FTP root, event log).
# "services.sh stop" ends them.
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
start web fastcgi-mono-server4 /applications=/:"$PWD/008_PriviRex/src" /socket=tcp:127.0.0.1:19080
start example fastcgi-mono-server4 /applications=/:"$PWD/001_TallaTix/example" /socket=tcp:127.0.0.1:19081
site() {
    echo "server { listen 127.0.0.1:$1; root $2; location / { include /etc/nginx/fastcgi_params;
        fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name; fastcgi_param PATH_INFO \"\";
        fastcgi_pass 127.0.0.1:$3; } }"
}
cat > "$RUN/nginx.conf" <<CONF
daemon off; pid $RUN/nginx.pid; error_log $RUN/nginx-error.log; events {}
http { access_log off; client_body_temp_path $RUN/nginx-body; fastcgi_temp_path $RUN/nginx-fcgi;
$(site 18080 "$PWD/008_PriviRex/src" 19080)
$(site 18081 "$PWD/001_TallaTix/example" 19081) }
CONF
nohup nginx -c "$RUN/nginx.conf" > "$RUN/nginx.log" 2>&1 &
for port in 14330 2121 19080 19081 18080 18081; do
    for i in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null && break; sleep 0.2; done
done
