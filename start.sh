#!/usr/bin/env bash
# Builds the service and starts what it needs: PostgreSQL, the SQL Server stand-in (stubs/SqlServer),
# and the service under fastcgi-mono-server4 behind nginx, at http://127.0.0.1:8080/Service1.asmx
set -e
cd "$(dirname "$0")"
root=$(pwd)
export MONO_IOMAP=all
dotnet build src/NewWebService.vbproj -nologo -v q
dotnet build stubs/SqlServer/SqlServer.vbproj -nologo -v q

pg_ctlcluster $(pg_lsclusters -h | awk 'NR==1 {print $1, $2}') start < /dev/null > /tmp/petc-pg.log 2>&1 || true
until su postgres -c "psql -q -c \"ALTER USER postgres PASSWORD 'postgres'\"" 2>/dev/null; do sleep 1; done

pkill -f 'SqlServer.dll' || true
pkill -f 'fastcgi-mono-server4' || true
nginx -s quit 2>/dev/null || true
sleep 1
nohup dotnet stubs/SqlServer/bin/SqlServer.dll src/App_Data/schema.sql < /dev/null > /tmp/petc-sqlserver.log 2>&1 &
for i in $(seq 60); do grep -q listening /tmp/petc-sqlserver.log && break; sleep 1; done
grep -q listening /tmp/petc-sqlserver.log || { cat /tmp/petc-sqlserver.log; exit 1; }

nohup fastcgi-mono-server4 /applications=/:"$root/src" /socket=tcp:127.0.0.1:9000 < /dev/null > /tmp/petc-fastcgi.log 2>&1 &
cat > /tmp/petc-nginx.conf <<CONF
events {}
http {
  server {
    listen 127.0.0.1:8080;
    root $root/src;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:9000;
    }
  }
}
CONF
nginx -c /tmp/petc-nginx.conf < /dev/null > /tmp/petc-nginx.log 2>&1
echo "serving http://127.0.0.1:8080/Service1.asmx"
