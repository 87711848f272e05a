#!/usr/bin/env bash
# Starts H0103MT the way its users start it: builds it, starts the local PostgreSQL that stands in for
# the Oracle server (data kept in $H0103MT_HOME/pgdata), creates the absolute folders of the shipped
# settings, puts the stand-in programs of stubs/Launcher beside the program and runs it under Mono
# (in Xvfb when no display is set) with the forms' fonts aliased by stubs/fonts/fonts.conf.
# Arguments are handed on to the program (ASP mode).
set -e
TOP=$(cd "$(dirname "$0")" && pwd)
H0103MT_HOME=/var/lib/h0103mt
BIN="$TOP/src/bin/Debug/net48"
dotnet build "$TOP/src/H0103MT.vbproj" -nologo -v q >/dev/null
dotnet build "$TOP/stubs/Launcher/Launcher.vbproj" -nologo -v q >/dev/null
"$TOP/db/start.sh" "$H0103MT_HOME/pgdata" 5433 keep
mkdir -p "$H0103MT_HOME/LOG" "$H0103MT_HOME/FTP" "$H0103MT_HOME/JANAL" "$BIN/C:/MATE/CSV" "$BIN/C:/CSV" "$BIN/C:/Janal"
for name in FrmHandy EndHostMsHT Backup H0120TY ExtCall; do
  cp "$TOP/stubs/Launcher/bin/Debug/net48/Launcher.exe" "$BIN/$name.exe"
done
cd "$BIN"
export MONO_IOMAP=all LANG=C.UTF-8 FONTCONFIG_FILE="$TOP/stubs/fonts/fonts.conf"
if [ -z "$DISPLAY" ]; then exec xvfb-run -a mono H0103MT.exe "$@"; fi
exec mono H0103MT.exe "$@"
