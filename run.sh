#!/usr/bin/env bash
# Starts DC_UNI_ADJ2 with the given tokens (e.g. ./run.sh /M), as on the bench PC but under
# Mono: with a display (Xvfb :99 when DISPLAY is not set), MONO_IOMAP=all for the program's
# .\ paths, the pty helper preloaded, and the device stand-in stubs/bench.py started when its
# control port does not answer.
set -e
cd "$(dirname "$0")"
BIN=src/bin/Release/net48
[ -f $BIN/DC_UNI_ADJ2.exe ] || dotnet build src/DCUNIADJ2.vbproj -c Release >/dev/null
if [ -z "${DISPLAY:-}" ]; then
  export DISPLAY=:99
  pgrep -f "Xvfb :99" >/dev/null || { Xvfb :99 -screen 0 1280x1024x24 >/dev/null 2>&1 & sleep 1; }
fi
PORT=$(sed -n 's/^PORT=//p' $BIN/DC_UNI_ADJ2.ini | tr -d '\r')
if ! (exec 3<>/dev/tcp/127.0.0.1/$((PORT + 1))) 2>/dev/null; then
  nohup python3 stubs/bench.py $BIN >/tmp/dc_uni_adj2-bench.log 2>&1 &
  sleep 1
fi
cd $BIN
MONO_IOMAP=all LD_PRELOAD=$PWD/libptyioctl.so exec mono DC_UNI_ADJ2.exe "$@"
