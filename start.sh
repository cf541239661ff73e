#!/usr/bin/env bash
# Builds ValvaTra, brings up its databases, FTP stand-in and layout (setup.sh), and starts it
# under Mono as on a customer's machine, from /C/Rentazo; arguments go to the program.
set -e
if [ -z "$DISPLAY" ]; then exec xvfb-run -a bash "$0" "$@"; fi
cd "$(dirname "$0")"
dotnet build src -nologo -v q
bash setup.sh
cp -r src/bin/Debug/net48/. stubs/QuaviVia.exe /C/Rentazo/
cd /
PATH="$OLDPWD/stubs:$PATH" MONO_IOMAP=all exec mono /C/Rentazo/ValvaTra.exe "$@"
