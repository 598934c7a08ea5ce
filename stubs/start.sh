#!/usr/bin/env bash
# Starts the built ANDownloader here with what it needs from stubs/: the PelronoNotes service
# stand-in on 127.0.0.1 (the program's two server settings pointed at it), the kernel32 stand-in
# through LD_LIBRARY_PATH, USERNAME and COMPUTERNAME as Windows sets them, MONO_IOMAP=all, and
# xvfb-run when there is no display. Prints what the stand-in received once the program ends.
# PELRONONOTES_SERVER1 may point the first setting elsewhere (a closed port, say).
set -u
cd "$(dirname "$0")/.."
port=${PELRONONOTES_PORT:-18080}
sed -i -E -e "s#(\"PelronoNotesServer1\" value=)\"[^\"]*\"#\1\"${PELRONONOTES_SERVER1:-http://127.0.0.1:$port/}\"#" \
    -e "s#(\"PelronoNotesServer2\" value=)\"[^\"]*\"#\1\"http://127.0.0.1:$port/\"#" src/bin/Debug/net48/ANDownloader.exe.config
export USERNAME=${USERNAME:-$(id -un)} COMPUTERNAME=${COMPUTERNAME:-$(hostname)} MONO_IOMAP=all
export LD_LIBRARY_PATH=$PWD/stubs/kernel32${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}
received=$(mktemp)
mono stubs/PelronoNotesServer/bin/Debug/net48/PelronoNotesServer.exe "http://127.0.0.1:$port/" "$COMPUTERNAME=1" > "$received" &
server=$!
sleep 1
if [ -n "${DISPLAY:-}" ]; then mono src/bin/Debug/net48/ANDownloader.exe "$@"; else xvfb-run -a mono src/bin/Debug/net48/ANDownloader.exe "$@"; fi
status=$?
kill $server
cat "$received"
rm -f "$received"
exit $status
