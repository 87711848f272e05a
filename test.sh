#!/usr/bin/env bash
# Builds H0103MT and runs all its tests: starts a fresh local PostgreSQL on port 5434 with the schema
# loaded, runs the xunit tests under Mono in Xvfb with the fonts of stubs/fonts/fonts.conf, stops the
# database and prints "N passed, N failed". Xvfb runs with -noreset: it stays up between the program's
# starts, as a start during a server reset cannot open the display.
TOP=$(cd "$(dirname "$0")" && pwd)
PGDIR=$(mktemp -d /tmp/h0103mt-pg.XXXXXX)
BIN=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -1)
trap 'runuser -u postgres -- "$BIN/pg_ctl" -D "$PGDIR" -m fast stop >/dev/null 2>&1; rm -rf "$PGDIR"' EXIT
"$TOP/db/start.sh" "$PGDIR" 5434 || exit 1
dotnet build "$TOP/stubs/Launcher/Launcher.vbproj" -nologo -v q >/dev/null || exit 1
export MONO_IOMAP=all H0103MT_TEST_PORT=5434 LANG=C.UTF-8 FONTCONFIG_FILE="$TOP/stubs/fonts/fonts.conf"
LOG=$(mktemp)
xvfb-run -a -s "-screen 0 1280x1024x24 -noreset" dotnet test "$TOP/tests/H0103MT.Tests/H0103MT.Tests.vbproj" -nologo 2>&1 | tee "$LOG"
rc=${PIPESTATUS[0]}
line=$(grep -E "(Passed|Failed)! +- Failed: " "$LOG" | tail -1)
failed=$(echo "$line" | sed -E 's/.*Failed: *([0-9]+).*/\1/'); passed=$(echo "$line" | sed -E 's/.*Passed: *([0-9]+).*/\1/')
echo "${passed:-0} passed, ${failed:-0} failed"
rm -f "$LOG"
[ "$rc" = 0 ] && [ -n "$line" ]
