#!/usr/bin/env bash
# Installs what the build and the tests need (Debian's packages), builds everything into out/ and
# runs all the tests under Mono.
set -uo pipefail
cd "$(dirname "$0")"
need=""
for c in mono:mono-complete mono-service:mono-complete resgen:mono-complete xvfb-run:xvfb xauth:xauth gcc:gcc microsocks:microsocks ip:iproute2; do
  command -v "${c%%:*}" >/dev/null || need="$need ${c#*:}"
done
if [ -n "$need" ]; then
  apt-get update -q && DEBIAN_FRONTEND=noninteractive apt-get install -y -q $need || exit 1
fi
bash build.sh || exit 1
runner=$(dotnet nuget locals global-packages -l | sed 's/^[^:]*: //')/xunit.runner.console/2.9.3/tools/net48
# The manager's tests run from its folder, where it finds ls.cfg and the server program.
cp "$runner"/* out/
export MONO_IOMAP=all PATH="$PWD/stubs:$PATH"
status=0
mono out/xunit.console.exe out/tests/ServerTests.dll -noshadow | tee out/test-results.txt || status=1
(cd out && xvfb-run -a mono xunit.console.exe ManagerTests.dll -noshadow) | tee -a out/test-results.txt || status=1
total=$(grep -o 'Total: [0-9]*' out/test-results.txt | awk '{s+=$2} END {print s+0}')
failed=$(grep -oE '(Errors|Failed): [0-9]*' out/test-results.txt | awk '{s+=$2} END {print s+0}')
echo "$((total - failed)) passed, $failed failed"
exit $status
