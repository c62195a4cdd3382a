#!/usr/bin/env bash
# Installs what the build and the tests need from Debian's packages:
# Mono runs the net48 programs and tests, libgdiplus draws, Xvfb gives a display.
set -euo pipefail
need=()
for p in mono-complete libgdiplus xvfb xauth cups-daemon cups-client printer-driver-cups-pdf; do
  dpkg -s "$p" >/dev/null 2>&1 || need+=("$p")
done
SUDO=""; [ "$(id -u)" -ne 0 ] && SUDO="sudo"
if [ ${#need[@]} -gt 0 ]; then
  $SUDO apt-get update
  DEBIAN_FRONTEND=noninteractive $SUDO apt-get install -y --no-install-recommends "${need[@]}"
fi
# Mono prints through CUPS: a PDF queue stands in for a printer (printed files land in ~/PDF).
pgrep -x cupsd >/dev/null || $SUDO cupsd
lpstat -p PDF >/dev/null 2>&1 || { $SUDO lpadmin -p PDF -E -v cups-pdf:/ -P /usr/share/ppd/cups-pdf/CUPS-PDF_noopt.ppd && $SUDO lpadmin -d PDF; }
