#!/usr/bin/env bash
# The one test command: builds the solution and runs every test project under Mono and Xvfb.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all TZ=UTC LANG=en_US.UTF-8 LC_ALL=en_US.UTF-8
dotnet build BackEnd.sln -nologo -v q
xvfb-run -a dotnet test BackEnd.sln --no-build -nologo
