#!/usr/bin/env bash
# Starts the agent's world on this machine and prints how to call the agent: builds the
# solution, starts the blob store (Azurite) and the intake host stand-in on 127.0.0.1, lays out
# stubs/run/ (agent/ with its config, xperf in win64/ and win32/, wevtutil in bin/, the CAD host
# stand-in with acad-etw.bat in acad/) and starts the CAD host stand-in. Running it again starts
# all afresh. LATEST_VERSION is the version the intake host offers (default 1.1.0.0).
set -euo pipefail
stubs="$(cd "$(dirname "$0")" && pwd)"
run="$stubs/run"
cd "$stubs/.."
dotnet build Program.sln -nologo -v q
[ -d "$stubs/node_modules" ] || npm ci --prefix "$stubs" --silent
if [ -f "$run/pids" ]; then kill $(cat "$run/pids") 2>/dev/null || true; fi
rm -rf "$run"
mkdir -p "$run/agent" "$run/win64" "$run/win32" "$run/bin" "$run/acad"
cp -r 002_PerfMonAgent/src/bin/Debug/net48/. "$stubs/AcPerfMonAgent.exe.config" "$run/agent/"
chmod +x "$run/agent/AcPerfMonAgent.exe"
cp "$stubs/xperf.exe" "$run/win64/"
cp "$stubs/xperf.exe" "$run/win32/"
cp "$stubs/wevtutil.exe" "$run/bin/"
cp "$stubs/acad-etw.bat" "$stubs/acad-etw.man" "$run/acad/"
cp "$(command -v sleep)" "$run/acad/acad.exe"

wait_port() {
    for _ in $(seq 100); do
        (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null && return 0
        sleep 0.2
    done
    echo "nothing answers on port $1" >&2
    return 1
}
"$stubs/node_modules/.bin/azurite-blob" --blobHost 127.0.0.1 --blobPort 10000 --loose \
    --skipApiVersionCheck --location "$run/azurite" >"$run/azurite.log" 2>&1 &
echo $! >>"$run/pids"
wait_port 10000
node "$stubs/intake.js" 8642 "${LATEST_VERSION:-1.1.0.0}" >"$run/intake.log" 2>&1 &
echo $! >>"$run/pids"
wait_port 8642
"$run/acad/acad.exe" infinity >/dev/null 2>&1 &
acad=$!
echo $acad >>"$run/pids"

cat <<TEXT
Started: intake host stand-in http://127.0.0.1:8642 (latest version ${LATEST_VERSION:-1.1.0.0}),
blob store http://127.0.0.1:10000/devstoreaccount1, CAD host stand-in pid $acad.
Call the agent with the wevtutil stand-in on PATH and a display (Xvfb), e.g.:
  export PATH="$run/bin:$run/agent:\$PATH"
  mono $run/agent/AcPerfMonAgent.exe /start /userid=me /pid=$acad /platform=x64 /file=/tmp/trace.etl /trace
End the trace by ending the CAD host stand-in (kill $acad); the monitor then leaves /tmp/trace.etl.gz.
TEXT
