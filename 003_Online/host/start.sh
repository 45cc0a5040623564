#!/bin/sh
# Starts the Online web service on http://127.0.0.1:PORT/Online.asmx (PORT defaults to 8080):
# it builds 003_Online/src/Online.vbproj, then fastcgi-mono-server4 serves 003_Online/src on a unix socket
# and nginx (as root, config host/nginx.conf) listens in front of it.
# Run folder (socket, logs, pids): /tmp/online-host-PORT. Stop: kill $(cat /tmp/online-host-PORT/*.pid)
set -e
HOST=$(cd "$(dirname "$0")" && pwd)
APP=$(cd "$HOST/../src" && pwd)
PORT=${1:-8080}
RUN=/tmp/online-host-$PORT
mkdir -p "$RUN"
dotnet build "$APP/Online.vbproj" -nologo -v q
# The product imports keep their progress in Progress.mdb beside the application.
[ -f "$APP/Progress.mdb" ] || sqlite3 "$APP/Progress.mdb" < "$APP/../../002_TalviTo/src/Schema/Progress.mdb.sql"
rm -f "$RUN/fastcgi.sock"
export MONO_IOMAP=all LANG=en_GB.UTF-8
# The SQL Server path writes its script files to C:\ which, on Mono, is a folder "C:" in the current folder.
cd "$RUN" && mkdir -p "C:"
nohup fastcgi-mono-server4 --applications=/:"$APP" --socket=unix --filename="$RUN/fastcgi.sock" \
    --logfile="$RUN/fastcgi.log" --loglevels=Standard > "$RUN/fastcgi.out" 2>&1 &
echo $! > "$RUN/fastcgi.pid"
i=0
until [ -S "$RUN/fastcgi.sock" ]; do
    i=$((i + 1)); [ $i -le 100 ] || { echo "fastcgi-mono-server4 did not start: $RUN/fastcgi.out" >&2; exit 1; }
    sleep 0.1
done
chmod 666 "$RUN/fastcgi.sock"
sed -e "s|@PORT@|$PORT|g" -e "s|@RUN@|$RUN|g" -e "s|@APP@|$APP|g" "$HOST/nginx.conf" > "$RUN/nginx.conf"
nginx -c "$RUN/nginx.conf" -p "$RUN" -e "$RUN/error.log"
echo "Online: http://127.0.0.1:$PORT/Online.asmx (run folder $RUN)"
