#!/usr/bin/env bash
# Builds the example site if needed and serves it at http://127.0.0.1:PORT/ (default 8080):
# fastcgi-mono-server4 on PORT+1 behind nginx, and the SQL Server stand-in (stubs/) on 127.0.0.1,14330 as
# Web.config's connection string names it. Ctrl-C stops all three.
set -e
port=${1:-8080}
here=$(cd "$(dirname "$0")" && pwd)
root=$here/src/RenveRioExamples
[ -f "$root/bin/RenveRioExamples.dll" ] || dotnet build "$here/src/App.vbproj"
stubs=$here/../stubs/bin/Debug/net48/Stubs.exe
[ -f "$stubs" ] || dotnet build "$here/../stubs/Stubs.csproj"
export MONO_IOMAP=all
run=$(mktemp -d)
sed -e "s|@PORT@|$port|; s|@FCGI@|$((port + 1))|; s|@ROOT@|$root|; s|@RUN@|$run|g" "$here/nginx.conf" > "$run/nginx.conf"
trap 'kill $(jobs -p) 2>/dev/null' EXIT
mono "$stubs" 14330 renverio renverio "$root/App_Data/UploadedFiles.sql" &
fastcgi-mono-server4 /applications=/:"$root" /socket=tcp:127.0.0.1:$((port + 1)) &
nginx -c "$run/nginx.conf" -g 'daemon off;' &
echo "Serving http://127.0.0.1:$port/Default.aspx"
wait
