#!/usr/bin/env bash
# Builds ValvaTra and starts it under Mono as on a customer's machine; arguments go to the program.
set -e
if [ -z "$DISPLAY" ]; then exec xvfb-run -a -s "-screen 0 1280x1024x24" bash "$0" "$@"; fi
cd "$(dirname "$0")"
dotnet build src -nologo -v q
cd /
MONO_IOMAP=all exec mono "$OLDPWD/src/bin/Debug/net48/ValvaTra.exe" "$@"
