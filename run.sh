#!/usr/bin/env bash
# Installs what is missing, builds and tests the library: ./run.sh test
set -euo pipefail
cd "$(dirname "$0")"

packages="mono-devel libmono-sqlite4.0-cil libsqlite3-0"

install_missing() {
  local missing=""
  for p in "$@"; do dpkg -s "$p" >/dev/null 2>&1 || missing="$missing $p"; done
  if [ -n "$missing" ]; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing
  fi
}

case "${1:-}" in
  test)
    install_missing $packages
    dotnet test tests/AutoprovLibs.Tests
    ;;
  *)
    echo "usage: $0 test" >&2
    exit 2
    ;;
esac
