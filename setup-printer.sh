#!/usr/bin/env bash
# Makes the cups-pdf printer "PDF" that runs and tests print to (Debian: cups and
# printer-driver-cups-pdf installed, run as root). Safe to run again: starts cupsd only when it is
# not running and re-adds the printer in place. Printed files land in $HOME/PDF of the user who
# printed (/etc/cups/cups-pdf.conf: Out ${HOME}/PDF).
set -euo pipefail

if ! pgrep -x cupsd >/dev/null; then
    mkdir -p /run/cups
    cupsd
fi
for _ in $(seq 1 30); do
    lpstat -r 2>/dev/null | grep -q 'is running' && break
    sleep 1
done

lpadmin -p PDF -v cups-pdf:/ -m lsb/usr/cups-pdf/CUPS-PDF_opt.ppd -E
cupsenable PDF
cupsaccept PDF
lpstat -p PDF
