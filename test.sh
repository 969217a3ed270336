#!/usr/bin/env bash
# Builds every project, starts the services that the tests need (stubs/services.sh), runs all tests
# under Mono and stops the services again.
set -e
cd "$(dirname "$0")"
dotnet build all.slnx
bash stubs/services.sh
trap 'bash stubs/services.sh stop' EXIT
export MONO_IOMAP=all LD_LIBRARY_PATH=$PWD/stubs/advapi32
dotnet test all.slnx --no-build
