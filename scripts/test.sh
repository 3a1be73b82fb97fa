#!/usr/bin/env bash
# Builds PWNET.sln once and runs every tests/*.Tests assembly with the xunit console runner under Mono.
# Last line: "N passed, N failed[, N skipped]". Exit non-zero on a build failure, a failed test or a crashed assembly.
# Env: PWNET_CONFIG (Release), PWNET_DB_PORT, PWNET_TEST_ODBC.
set -uo pipefail
cd "$(dirname "$0")/.."
CONFIG="${PWNET_CONFIG:-Release}"
export MONO_IOMAP=all
ODBC="Driver={MariaDB Unicode};Server=127.0.0.1;Port=${PWNET_DB_PORT:-3306};Database=pwnet;Uid=pwnet;Pwd=pwnet;Option=2;"
export PWNET_TEST_ODBC="${PWNET_TEST_ODBC:-$ODBC}"
RUNNER="${NUGET_PACKAGES:-${HOME:-/root}/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
rc=0; passed=0; failed=0; skipped=0

bash scripts/db-start.sh || { echo "database did not start"; rc=1; }

rm -f tests/*.Tests/bin/"$CONFIG"/*.Tests.dll
if ! dotnet build PWNET.sln -c "$CONFIG" -nologo -v q -clp:ErrorsOnly; then
  echo "BUILD FAILED"; rc=1
fi

# the HTTP tests (tests/PWNET.Tests) run against the started site
PWNET_NOBUILD=1 PWNET_CONFIG="$CONFIG" bash scripts/start.sh >/tmp/pwnet-start.log 2>&1 || { echo "site did not start:"; tail -20 /tmp/pwnet-start.log; rc=1; }

OUT="$(mktemp)"
for proj in tests/*.Tests/*.Tests.vbproj; do
  name="$(basename "$proj" .vbproj)"
  dll="$(dirname "$proj")/bin/$CONFIG/$name.dll"
  if [ ! -f "$dll" ]; then echo "$name: not built"; failed=$((failed+1)); rc=1; continue; fi
  timeout 1800 mono "$RUNNER" "$dll" -parallel none -noappdomain 2>&1 | tee "$OUT"
  r=${PIPESTATUS[0]}
  line="$(grep -E "^ +$name +Total: [0-9]+" "$OUT" | tail -1)"
  if [ -z "$line" ]; then echo "$name: runner crashed (exit $r)"; failed=$((failed+1)); rc=1; continue; fi
  n() { sed -E "s/.*$1: ([0-9]+).*/\1/" <<<"$line"; }
  t=$(n Total); e=$(n Errors); f=$(n Failed); s=$(n Skipped)
  passed=$((passed+t-f-s)); failed=$((failed+f+e)); skipped=$((skipped+s))
  [ "$r" -eq 0 ] && [ $((f+e)) -eq 0 ] || rc=1
done
rm -f "$OUT"
[ "$failed" -gt 0 ] && rc=1
summary="$passed passed, $failed failed"
[ "$skipped" -gt 0 ] && summary="$summary, $skipped skipped"
echo "$summary"
exit $rc
