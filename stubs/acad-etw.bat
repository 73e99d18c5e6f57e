#!/usr/bin/env bash
# Stand-in for acad-etw.bat, which sits beside the CAD host's executable: "/register" registers
# the event provider of the manifest beside it with wevtutil.
cd "$(dirname "$0")" || exit 1
[ "$1" = /register ] && exec wevtutil.exe im acad-etw.man
