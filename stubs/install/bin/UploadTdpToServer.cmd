#!/usr/bin/env bash
# Stand-in for UploadTdpToServer.cmd: the same client as UploadTdpToServer.exe.
exec "$(dirname "$0")/UploadTdpToServer.exe" "$@"
