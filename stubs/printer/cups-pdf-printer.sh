#!/usr/bin/env bash
# Stand-in for a real printer: installs Debian's CUPS with its PDF driver, starts cupsd and adds a
# PDF queue as the default printer, so that Print writes its pages into a PDF file
# (cups-pdf puts them in ~/PDF of the user who prints). Needs root.
set -euo pipefail
if ! command -v cupsd >/dev/null || [ ! -e /usr/lib/cups/backend/cups-pdf ]; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y cups printer-driver-cups-pdf
fi
pgrep -x cupsd >/dev/null || cupsd
for _ in $(seq 50); do lpstat -r >/dev/null 2>&1 && break; sleep 0.2; done
lpadmin -p PDF -E -v cups-pdf:/ -m lsb/usr/cups-pdf/CUPS-PDF_opt.ppd
lpadmin -d PDF
lpstat -d
