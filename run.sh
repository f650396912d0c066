#!/usr/bin/env bash
# Builds everything, then
#   bash run.sh test                                    runs the tests
#   bash run.sh example TYPE [TITLE [USE-USER-FIELDS]]  opens the dialog through the example
# Each starts the SQL Server stand-in (stubs/SqlServer) unless one answers on its port, and stops
# the one it started when it ends. Without a display, the dialog runs under xvfb-run.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build -nologo -v q brasaLio.slnx
answers() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }
serve() { # PORT DATABASE-FILE
  answers "$1" && return
  dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll "$1" "$2" >/dev/null &
  trap "kill $!" EXIT
  until answers "$1"; do kill -0 $! || exit 1; sleep 0.2; done
}
gui() { if [ -n "${DISPLAY:-}" ]; then mono "$@"; else xvfb-run -a mono "$@"; fi; }
case "${1:-}" in
  test)
    out=tests/bin/Debug/net48
    rm -f $out/MCMain.db
    serve 14331 $out/MCMain.db
    cp "$(dotnet nuget locals global-packages -l | cut -d' ' -f2)"xunit.runner.console/2.9.3/tools/net472/* $out
    # Mono's settings provider reads the .config of the program that runs: the runner's, without app domains.
    cp $out/tests.dll.config $out/xunit.console.exe.config
    cd $out && gui xunit.console.exe tests.dll -noappdomain ;;
  example)
    serve 14330 example/bin/MCMain.db
    shift
    gui example/bin/Debug/net48/example.exe "$@" ;;
  *) echo "usage: bash run.sh test | bash run.sh example TYPE [TITLE [USE-USER-FIELDS]]" >&2; exit 2 ;;
esac
