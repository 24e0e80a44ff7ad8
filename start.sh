#!/bin/bash
# Starts the Discharges site: the SQL Server stand-in, fastcgi-mono-server4 and nginx, on
# 127.0.0.1. Usage: bash start.sh [HTTP port]. Settings (environment): PORT (8080), FCGI_PORT
# (PORT+1), SQL_PORT (14330, the port the registry settings name), DATA_DIR (run/data),
# MONO_REGISTRY_PATH (stubs/registry), NO_BUILD=1 to skip the build. Ctrl-C ends all it started.
set -e
root=$(cd "$(dirname "$0")" && pwd)
export PORT=${1:-${PORT:-8080}} FCGI_PORT=${FCGI_PORT:-$(( ${1:-${PORT:-8080}} + 1 ))}
export SQL_PORT=${SQL_PORT:-14330}
export MONO_REGISTRY_PATH=${MONO_REGISTRY_PATH:-$root/stubs/registry} MONO_IOMAP=all
export DISCHARGES_BO_CN="Server=127.0.0.1,$SQL_PORT;Database=Discharges;User ID=discharges;Password=discharges"
data=${DATA_DIR:-$root/run/data}
run=$(mktemp -d "${TMPDIR:-/tmp}/discharges.XXXXXX")
chmod 755 "$run" # started by root, nginx's workers run as nobody and spool bodies and answers here
[ -n "$NO_BUILD" ] || dotnet build "$root/Discharges.slnx" -v q -nologo >/dev/null
mkdir -p "$data"
trap 'kill $(jobs -p) 2>/dev/null; wait; rm -rf "$run"' EXIT
trap 'exit 0' INT TERM
mono "$root/stubs/SqlServer/bin/SqlServer.exe" "$SQL_PORT" "$data" "$root/MelnoDor/sql" &
PATH="$root/stubs/vbnc:$PATH" fastcgi-mono-server4 /applications=/:"$root/ASP/src" \
  /socket=tcp:127.0.0.1:$FCGI_PORT >"$run/fastcgi.log" 2>&1 &
sed -e "s|@RUN@|$run|g; s|@PORT@|$PORT|g; s|@FCGI_PORT@|$FCGI_PORT|g" \
  -e "s|@SITE@|$root/ASP/src|g; s|@USERS@|$root/stubs/users|g" "$root/ASP/nginx.conf" >"$run/nginx.conf"
nginx -c "$run/nginx.conf" -p "$run" -e "$run/nginx-error.log" &
echo "Discharges is at http://127.0.0.1:$PORT/test.aspx"
wait
