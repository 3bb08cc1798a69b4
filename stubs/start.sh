#!/usr/bin/env bash
# Start command: builds Updater.exe and the stand-ins, serves stubs/Scriptafix as the program file
# (with blank placeholders for the DLL and Icon.ico) from the update server's stand-in, and runs
# Updater.exe in /tmp/updater-run/install (made with VersionOLD.txt 1 when it is missing) on $DISPLAY.
# Usage: bash stubs/start.sh [SERVED_VERSION, default 2]; PORT sets the stand-in's port (default 8765).
set -e
cd "$(dirname "$0")/.."
for project in src stubs/UpdateServer stubs/Scriptafix; do dotnet build -nologo -v q "$project"; done
run=/tmp/updater-run
port=${PORT:-8765}
mkdir -p "$run/served"
printf %s "${1:-2}" > "$run/served/Version.txt"
cp stubs/Scriptafix/bin/Debug/net48/Scriptafix.exe "$run/served/"
: > "$run/served/ComponentFactory.Krypton.Toolkit.DLL"
: > "$run/served/Icon.ico"
[ -d "$run/install" ] || { mkdir "$run/install"; printf 1 > "$run/install/VersionOLD.txt"; }
cp src/bin/Debug/net48/Updater.exe* "$run/install/"
dotnet stubs/UpdateServer/bin/Debug/net10.0/UpdateServer.dll "$run/served" "$port" \
    updateuser:YOUR_PASSWORD Updateuser:YOUR_PASSWORD Updateuser:YOUR_OTHER_PASSWORD &
trap "kill $!" EXIT
until (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; do sleep 0.2; done
cd "$run/install"
http_proxy="http://127.0.0.1:$port" MONO_IOMAP=all mono Updater.exe
