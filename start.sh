#!/usr/bin/env bash
# Builds the site, lays its database, starts the directory stand-in (slapd), the ASP.NET host
# (fastcgi-mono-server4) and nginx in front of it, and prints the page's address.
set -e
cd "$(dirname "$0")"
root=$PWD run=/tmp/importad
mkdir -p $run
dotnet build src/App.vbproj -nologo -v q
[ -f stubs/slapd/slapd.pid ] && kill "$(cat stubs/slapd/slapd.pid)" 2>/dev/null && sleep 1
pkill -f "fastcgi-mono-server4.*127.0.0.1:9000" && sleep 1
[ -f $run/nginx.pid ] && kill "$(cat $run/nginx.pid)" 2>/dev/null && sleep 1
rm -f src/App_Data/app.db
sqlite3 src/App_Data/app.db < src/App_Data/schema.sql
sqlite3 src/App_Data/app.db < stubs/seed.sql
(cd stubs/slapd && rm -rf data && mkdir data && slapadd -f slapd.conf -l seed.ldif && slapd -f slapd.conf -h ldap://127.0.0.1:389/)
nohup fastcgi-mono-server4 /applications=/:"$root/src" /socket=tcp:127.0.0.1:9000 > $run/fastcgi.log 2>&1 &
sed "s|@ROOT@|$root|g" stubs/nginx.conf > $run/nginx.conf
nginx -p $run -c $run/nginx.conf -e $run/nginx-error.log
for i in $(seq 60); do curl -sf -o /dev/null -u secadmin:Admin-2026 http://127.0.0.1:8080/importad.aspx && break; sleep 1; done
echo "Open http://127.0.0.1:8080/importad.aspx (sign in as secadmin / Admin-2026)"
