#!/usr/bin/env bash
# Installs what is needed, builds, starts MariaDB and the site (start.sh), then runs every test against it.
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
bash "$root/start.sh"
dotnet test "$root/tests/Tests.vbproj" -nologo
