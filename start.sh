#!/usr/bin/env bash
# Starts SepPdv under Mono with run/ as its working folder (its drive C: is then run/C:),
# building it first when needed. Unless a server answers on 127.0.0.1:1433, it starts the
# SQL Server stand-in there for as long as the program runs, and it puts the sample sales into
# this year's backup folder when they are missing. Mono resolves this machine's name to its
# network address, not to 127.0.0.1, so a new SepPdv.dat names the instance on localhost.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build SepPdv.sln -nologo -v q
mkdir -p run
if ! (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; then
    mono stubs/SqlServer/bin/SqlServer.exe 1433 > run/SqlServer.log 2>&1 &
    trap 'kill $!' EXIT
    until (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; do sleep 0.2; done
fi
dat="run/C:/SepPdv/SepPdv.dat"
[ -f "$dat" ] || { mkdir -p "${dat%/*}"; printf '%s' 'localhost\SQLEXPRESS,1433' > "$dat"; }
bk="run/C:/SierraBDBak/Pdv/$(date +%Y)"
for day in 20261201 20261202; do
    [ -f "$bk/BK$day.zip" ] || 7za a -tzip "$bk/BK$day.zip" "./stubs/SqlServer/samples/BK$day/*" > /dev/null
done
cd run
mono ../src/bin/Debug/net48/SepPdv.exe
