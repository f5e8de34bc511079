#!/usr/bin/env bash
# Printer stand-in: starts the CUPS daemon (if it is not running) with Debian's cups-pdf printer "PDF" as the
# default printer, so Mono's printing (print preview too) finds a valid printer. Installs nothing: needs the
# Debian packages cups and printer-driver-cups-pdf. Printed jobs land as PDF files in cups-pdf's output folder
# (/etc/cups/cups-pdf.conf: ~/PDF of the printing user, /var/spool/cups-pdf/ANONYMOUS for anonymous jobs).
set -euo pipefail
mkdir -p /run/cups
running() { lpstat -r 2>/dev/null | grep -q "is running"; }
running || cupsd
for i in $(seq 50); do running && break; sleep 0.1; done
lpstat -p PDF >/dev/null 2>&1 || lpadmin -p PDF -E -v cups-pdf:/ -P /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd
lpadmin -d PDF
lpstat -p -d
