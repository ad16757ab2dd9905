#!/usr/bin/env bash
# Starts the printer WSPrinting prints its labels on: CUPS with a cups-pdf queue named PDF (Debian's cups and
# printer-driver-cups-pdf stand in for the label printer), made the default. Safe to run again.
# Each printed job becomes a PDF in cups-pdf's Out folder (/etc/cups/cups-pdf.conf; on Debian ${HOME}/PDF of
# the user who printed, e.g. /root/PDF).
set -euo pipefail
running() { lpstat -r 2>/dev/null | grep -qx "scheduler is running"; }
running || /usr/sbin/cupsd
for i in $(seq 50); do running && break; sleep 0.2; done
lpstat -p PDF >/dev/null 2>&1 || lpadmin -p PDF -v cups-pdf:/ -E -P /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd
lpadmin -d PDF
lpoptions -d PDF >/dev/null
