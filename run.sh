#!/usr/bin/env bash
# Starts the program here: MariaDB and the SQL Server stand-in, then Form1 under mono in a run
# folder (AUTOSEND_RUN_DIR, all lower case, its path holding "autosendtoserver") that has the
# settings files and c:/logs. Settings already in that folder (a saved optautosendtoserver) stay.
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
"$root/stubs/services.sh"
dotnet build "$root/src" -nologo -v q
dir=${AUTOSEND_RUN_DIR:-/tmp/autosendtoserver}
mkdir -p "$dir/c:/logs"
cp "$root/src/importexport" "$root/src/dataprog" "$dir/"
cd "$dir"
export MONO_IOMAP=all
if [ -z "${DISPLAY:-}" ]; then exec xvfb-run -a mono "$root/src/bin/Debug/net48/autosendtoserver.exe"; fi
exec mono "$root/src/bin/Debug/net48/autosendtoserver.exe"
