#!/usr/bin/env bash
# Stand-in for the converter suite's solidworks_jt.cmd: ROOT OUT CONVTYPE [read_motion] writes
# the JT file of the model ROOT.
[ -f "$1" ] || { echo "solidworks_jt: no input $1" >&2; exit 1; }
{ echo "JT source=$(basename "$1") conversion=$3 ${4:-}"; cat "$1"; } > "$2"
