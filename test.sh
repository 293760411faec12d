#!/usr/bin/env bash
# Builds and starts the site (start.sh), runs the tests under tests/ against it, then stops the site.
set -e
cd "$(dirname "$0")"
bash start.sh
trap 'bash start.sh stop' EXIT
dotnet test tests/Tests.vbproj -nologo
