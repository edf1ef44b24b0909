#!/usr/bin/env bash
# Starts what the program needs here: PostgreSQL, the SQL Server stand-in (stubs/SqlServer, built
# beforehand) on localhost:1433 and the company databases CDN_Firma and CDN_Filia, both from
# stubs/Optima/Firma.sql. With --fresh they are loaded anew even when they are there.
set -e
cd "$(dirname "$0")/.."
pg=/var/run/postgresql
ver=$(ls /usr/lib/postgresql | sort -n | tail -1)
pg_lsclusters -h | grep -q . || pg_createcluster "$ver" main
pg_ctlcluster "$(pg_lsclusters -h | awk 'NR==1{print $1}')" main start 2>/dev/null || true
until pg_isready -q -h $pg; do sleep 1; done
su postgres -c "psql -tAc \"select 1 from pg_roles where rolname='$(id -un)'\"" | grep -q 1 || su postgres -c "createuser -s $(id -un)"
for db in CDN_Firma CDN_Filia; do
  if [ "$1" = --fresh ] || ! psql -h $pg -d $db -c '' 2>/dev/null; then
    pkill -f SqlServerStandIn.dll && sleep 1 || true
    dropdb -h $pg --if-exists --force $db
    createdb -h $pg $db
    psql -q -h $pg -d $db -f stubs/Optima/Firma.sql
  fi
done
pgrep -f SqlServerStandIn.dll >/dev/null || (nohup dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServerStandIn.dll > /tmp/SqlServerStandIn.log 2>&1 &)
until (echo > /dev/tcp/localhost/1433) 2>/dev/null; do sleep 1; done
