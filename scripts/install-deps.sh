#!/usr/bin/env bash
# Installs what the build and the tests need from Debian's packages:
# Mono runs the net48 programs and tests, libgdiplus draws, Xvfb gives a display.
set -euo pipefail
need=()
for p in mono-complete libgdiplus xvfb xauth; do
  dpkg -s "$p" >/dev/null 2>&1 || need+=("$p")
done
if [ ${#need[@]} -gt 0 ]; then
  SUDO=""; [ "$(id -u)" -ne 0 ] && SUDO="sudo"
  $SUDO apt-get update
  DEBIAN_FRONTEND=noninteractive $SUDO apt-get install -y --no-install-recommends "${need[@]}"
fi
