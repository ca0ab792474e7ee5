#!/usr/bin/env bash
# Starts SepPdv under Mono with run/ as its working folder (its drive C: is then run/C:),
# building it first when needed.
set -euo pipefail
cd "$(dirname "$0")"
exe=src/bin/Debug/net48/SepPdv.exe
dotnet build SepPdv.sln -nologo -v q
mkdir -p run
cd run
exec mono "../$exe"
