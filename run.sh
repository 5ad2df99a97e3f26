#!/usr/bin/env bash
# Builds the library with its stand-ins, starts the SQL Server stand-in on 127.0.0.1:14330, then runs
# the tests (bash run.sh tests) or the example with its SQL statements (bash run.sh example SQL...).
set -e
cd "$(dirname "$0")"
what=$1
shift
out=$PWD/$what/bin
dotnet build "$what" -o "$out" -v q -nologo
dotnet build stubs/SqlServer -o stubs/SqlServer/bin -v q -nologo
gcc -shared -fPIC -o "$out/libkernel32.so" stubs/kernel32/kernel32.c
data=$(mktemp -d)
dotnet stubs/SqlServer/bin/SqlServer.dll 14330 sa secret "$data" &
server=$!
trap 'kill $server; rm -rf "$data"' EXIT
timeout 30 bash -c 'until (: </dev/tcp/127.0.0.1/14330) 2>/dev/null; do sleep 0.2; done'
export MONO_IOMAP=all MONO_REGISTRY_PATH=$out/registry
unset DISPLAY
if [ "$what" = tests ]; then
    mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" "$out/Tests.dll" -noshadow -parallel none
else
    mono "$out/Example.exe" "$@"
fi
