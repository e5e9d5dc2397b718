#!/usr/bin/env bash
# Starts both web samples on http://localhost: the SQL Server stand-in on port 1433, the ASP.NET
# host (fastcgi-mono-server4) on port 9000 and nginx on port 80. Build the solution first.
set -e
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe 1433 /tmp/otd-links.db > /tmp/otd-sqlserver.log 2>&1 &
fastcgi-mono-server4 --root="$PWD" --socket=tcp:127.0.0.1:9000 \
    --applications=/FreeEbookExample11:003_FreeEbookExample/src,/FreeEbookExample11_C:005_FreeEbookExampleC/src \
    > /tmp/otd-fastcgi.log 2>&1 &
nginx -p "$PWD" -c web/nginx.conf
echo "Serving http://localhost/FreeEbookExample11/ and http://localhost/FreeEbookExample11_C/"
