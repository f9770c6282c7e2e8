#!/usr/bin/env bash
# Builds everything, starts MariaDB and the SQL Server stand-in, and runs the tests under Xvfb.
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
"$root/stubs/services.sh"
dotnet build "$root/src" -nologo -v q
MONO_IOMAP=all xvfb-run -a dotnet test "$root/tests" -nologo
