#!/usr/bin/env bash
# Builds Security and runs its tests or starts the program.
#   ./build.sh test    build everything and run every test
#   ./build.sh start   start the program (with the stand-in servers)
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1

need() {  # installs Mono and Xvfb with apt-get when they are missing
  if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null || ! command -v xauth >/dev/null; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete xvfb xauth >/dev/null
  fi
}

case "${1:-test}" in
  test)
    need
    dotnet build Security.sln -nologo -v:q
    xvfb-run -a dotnet test Security.sln --no-build -nologo
    ;;
  start)
    need
    echo "The program does not build yet." >&2; exit 1
    ;;
  *) echo "usage: $0 test|start" >&2; exit 2 ;;
esac
