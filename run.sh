#!/bin/bash
# Builds the library, the example and the stand-ins of stubs/, then runs under Mono the tests
# (bash run.sh test) or the example (bash run.sh example ARGS...) with the environment they need.
set -e
cd "$(dirname "$0")"
gcc -shared -fPIC -o stubs/mpr/libmpr.so stubs/mpr/mpr.c
dotnet build stubs/System.ServiceProcess --nologo -v q
dotnet build example --nologo -v q
run=$(mktemp -d)
export MONO_IOMAP=all
export MONO_EVENTLOG_TYPE=${MONO_EVENTLOG_TYPE:-local:$run/eventlog}
export MONO_PATH=$PWD/stubs/System.ServiceProcess/bin/Debug/net48
export LD_LIBRARY_PATH=$PWD/stubs/mpr${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}
export ELLETRA_SERVICES=${ELLETRA_SERVICES:-$run/services}
mkdir -p "$ELLETRA_SERVICES"
case "$1" in
  test) dotnet test tests ;;
  example) shift; mono example/bin/Debug/net48/Example.exe "$@" ;;
  *) echo "usage: bash run.sh test | bash run.sh example ARGS..." >&2; exit 2 ;;
esac
