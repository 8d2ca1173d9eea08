#!/usr/bin/env bash
# Builds every project of the repository, and the stand-in stubs/kernel32.c, into out/.
set -euo pipefail
cd "$(dirname "$0")"
for p in VeldaLorServerService/src/App.vbproj VeldaLorServerService/Tests/ServerTests.vbproj TorsaVo/src/TorsaVo.csproj TorsaVo/Tests/ManagerTests.csproj stubs/ChatServer/ChatServer.vbproj; do
  dotnet build "$p" -nologo -v quiet -clp:ErrorsOnly
done
gcc -shared -fPIC -O2 -o out/libkernel32.so stubs/kernel32.c
cp out/libkernel32.so out/tests/
