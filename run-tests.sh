#!/usr/bin/env bash
# Builds every project, starts the SQL Server stand-in on a free loopback port with a fresh data
# folder, runs every test project under Mono and Xvfb, and stops the stand-in. Exits non-zero on
# any failure.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all

projects=(
  stubs/SqlServer/SqlServer.csproj
  stubs/Setup/Setup.vbproj
  stubs/ErpHost/ErpHost.vbproj
  stubs/Excel/Excel.vbproj
  001_OpPreliminari/src/OpPreliminari.vbproj
  002_SytaVan/src/BFVEBOLL.csproj
  002_SytaVan/example/Example.csproj
  003_SytaVan/src/SytaVan.vbproj
  003_SytaVan/example/Example.vbproj
  001_OpPreliminari/tests/OpPreliminari.Tests.vbproj
  002_SytaVan/tests/BFVEBOLL.Tests.csproj
  003_SytaVan/tests/BNMGSTLIVBS.Tests.vbproj
)
for p in "${projects[@]}"; do
  dotnet build "$p" -nologo -v q -clp:ErrorsOnly
done

data=$(mktemp -d)
log="$data/standin.log"
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll 0 "$data/db" > "$log" 2>&1 &
standin=$!
trap 'kill $standin 2>/dev/null || true; rm -rf "$data"' EXIT
for _ in $(seq 50); do grep -q listening "$log" && break; sleep 0.2; done
port=$(sed -n 's/.*127\.0\.0\.1:\([0-9]*\),.*/\1/p' "$log")
[ -n "$port" ] || { cat "$log"; exit 1; }
export SQLSERVER_STANDIN="127.0.0.1,$port"

runner="$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
fail=0
out="$data/tests.log"
run() { xvfb-run -a -s "-screen 0 1280x1024x24" mono "$@" -noappdomain -parallel none | tee -a "$out" || fail=1; }
run "001_OpPreliminari/tests/bin/MEDIA V23/OpPrelim/xunit.console.exe" "001_OpPreliminari/tests/bin/MEDIA V23/OpPrelim/OpPreliminari.Tests.dll"
run "$runner" 002_SytaVan/tests/bin/Debug/net48/BFVEBOLL.Tests.dll
run "$runner" 003_SytaVan/tests/bin/Debug/net48/BNMGSTLIVBS.Tests.dll
# One closing line for all test projects.
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$out" |
  awk '{t+=$1; f+=$2+$3; s+=$4} END {printf "%d passed, %d failed, %d skipped\n", t-f-s, f, s}'
exit $fail
