#!/usr/bin/env bash
# Start: builds the example and the PREUpdater stand-in, sets up MariaDB and a display, points UpdateFTP
# at the stand-in's output folder and runs the example under Mono with this script's arguments.
set -euo pipefail
cd "$(dirname "$0")/.."
source .ci/db.sh
dotnet build stubs/PREUpdater -v q -nologo
dotnet build example -v q -nologo
printf '%s\n' "$PWD/stubs/PREUpdater/bin/Debug/net48/" | mysql --local-infile=1 neg \
  -e "DELETE FROM UpdateFTP; LOAD DATA LOCAL INFILE '/dev/stdin' INTO TABLE UpdateFTP FIELDS ESCAPED BY ''"
run=(); [ -n "${DISPLAY:-}" ] || run=(xvfb-run -a)
"${run[@]}" mono example/bin/Debug/net48/Ejemplo.exe "$@"
