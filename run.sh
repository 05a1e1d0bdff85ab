#!/usr/bin/env bash
# ./run.sh test  : installs what is missing, builds the program and its tests, runs the tests.
# ./run.sh start : installs what is missing, builds, starts the SQL Server stand-in on data/
#                  (creating the destination catalog from src/Destination.sql when it is new)
#                  and opens the program (under Xvfb when there is no display).
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all LANG=en_US.UTF-8

packages="mono-complete libgdiplus xvfb xauth tdsodbc unixodbc libtiff-tools"
missing=$(for p in $packages; do dpkg -s "$p" >/dev/null 2>&1 || echo "$p"; done)
if [ -n "$missing" ]; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y $missing
fi
odbcinst -q -d -n FreeTDS >/dev/null 2>&1 || odbcinst -i -d -f /usr/share/tdsodbc/odbcinst.ini

case "${1:-}" in
test)
    dotnet build tests/WelvoVio.Tests.vbproj -nologo -v q
    runner=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
    log=$(mktemp)
    set +e
    xvfb-run -a mono "$runner" tests/bin/Debug/net48/WelvoVio.Tests.dll -noshadow | tee "$log"
    rc=${PIPESTATUS[0]}
    set -e
    # The summary line that CI reads: "N passed, N failed".
    awk '/Total: /{gsub(",",""); for(i=1;i<=NF;i++){if($i=="Total:")t=$(i+1); if($i=="Failed:")f=$(i+1); if($i=="Errors:")e=$(i+1)}}
         END{print "tests: " (t-f-e) " passed, " (f+e) " failed"}' "$log"
    exit "$rc"
    ;;
start)
    dotnet build src/WelvoVio.vbproj -nologo -v q
    dotnet build stubs/SqlServer/SqlServer.vbproj -nologo -v q
    mkdir -p data
    mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe --port 14330 --data data --init Dest src/Destination.sql &
    server=$!
    trap 'kill $server 2>/dev/null' EXIT
    if [ -n "${DISPLAY:-}" ]; then
        mono src/bin/Debug/net48/WelvoVio.exe
    else
        xvfb-run -a -s "-screen 0 1280x1024x24" mono src/bin/Debug/net48/WelvoVio.exe
    fi
    ;;
*)
    echo "usage: ./run.sh test | start" >&2; exit 2
    ;;
esac
