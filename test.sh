#!/bin/sh
# Builds the wininet stand-in, the library, the tests and the example into bin/, then runs the tests under Mono.
set -e
cd "$(dirname "$0")"
dotnet build tests -o bin
dotnet build ejemplo -o bin
gcc -shared -fPIC -o bin/libwininet.so stubs/wininet.c -lcurl
cd bin
mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net462/xunit.console.exe" Tests.dll -noshadow
