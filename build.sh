#!/usr/bin/env bash
# Builds Security and runs its tests or starts the program.
#   ./build.sh test    build everything and run every test
#   ./build.sh start   start the program (with the stand-in servers)
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1

need() {  # installs Mono, Xvfb and GnuPG (the OpenPGP tests) with apt-get when they are missing
  if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null || ! command -v xauth >/dev/null || ! command -v gpg >/dev/null; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete xvfb xauth gnupg >/dev/null
  fi
}

case "${1:-test}" in
  test)
    need
    dotnet build Security.sln -nologo -v:q -clp:ErrorsOnly
    xvfb-run -a dotnet test Security.sln --no-build -nologo
    ;;
  start)   # ./build.sh start [arguments of the program, e.g. unattended]
    need
    dotnet build Security.sln -nologo -v:q -clp:ErrorsOnly
    bin=002_eZPositivePay/src/bin/Debug/net48
    # The program reads its configs and shared data from <common application data>/<Company>/<Product>
    # (Mono: /usr/share/Selbemex Systems Inc/eZPositivePay); examples go there unless already there.
    shared="/usr/share/Selbemex Systems Inc/eZPositivePay"
    mkdir -p "$shared"
    for f in "$bin"/FIBranding.config "$bin"/PPImport.config "$bin"/data/PositivePayPreferences.xml \
             "$bin"/data/CompanyFiles.xml "$bin"/data/ExampleCompany.xml \
             "$bin"/data/ExampleBankPublicKey.asc; do
      [ -e "$shared/${f##*/}" ] || cp "$f" "$shared"/
    done
    # The example user settings (endpoint "Folder": files to $shared/Exports) unless the user has settings.
    user="${XDG_CONFIG_HOME:-$HOME/.config}/eZPositivePay"
    mkdir -p "$user" "$shared/Exports"
    [ -e "$user/PPUserSettings.xml" ] || cp "$bin/data/PPUserSettings.xml" "$user"/
    # The stand-in servers on 127.0.0.1:8089, unless they already answer there.
    up() { (exec 3<>/dev/tcp/127.0.0.1/8089) 2>/dev/null; }
    servers=
    if ! up; then
      mono stubs/Servers/bin/Debug/net48/StubServers.exe >/dev/null 2>&1 & servers=$!
      for _ in $(seq 50); do up && break; sleep 0.2; done
    fi
    # The example data is in dollars: without a locale Mono formats amounts with the invariant culture.
    loc=${LC_ALL:-${LANG:-}}; case "$loc" in ""|C|C.*|POSIX) loc=en_US.UTF-8 ;; esac
    rc=0
    if [ -n "${DISPLAY:-}" ]; then (cd "$bin" && LC_ALL=$loc mono eZPositivePay.exe "${@:2}") || rc=$?
    else (cd "$bin" && xvfb-run -a env LC_ALL=$loc mono eZPositivePay.exe "${@:2}") || rc=$?; fi
    [ -n "$servers" ] && kill "$servers"
    exit $rc
    ;;
  *) echo "usage: $0 test|start" >&2; exit 2 ;;
esac
