#!/usr/bin/env bash
# Stand-in for the Windows DLLs advapi32.dll and kernel32.dll: builds libsyncwin32.so from
# win32.c (gcc; installed when missing). 001's build copies it and Syncronizer.dll.config
# (the dllmap) next to Syncronizer.dll. Idempotent.
set -euo pipefail
cd "$(dirname "$0")"
if ! command -v gcc >/dev/null; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq gcc libc6-dev >/dev/null
fi
mkdir -p bin
if [ ! -f bin/libsyncwin32.so ] || [ win32.c -nt bin/libsyncwin32.so ]; then
  gcc -shared -fPIC -O2 -Wall -o bin/libsyncwin32.so win32.c
fi
