#!/bin/bash
# The printer stand-in: Debian's CUPS with the cups-pdf queue "PDF" as the default printer.
# Printing writes a PDF file into ~/PDF (cups-pdf's Out setting). Safe to run more than once.
pgrep -x cupsd >/dev/null || cupsd
for i in $(seq 1 20); do lpstat -r 2>/dev/null | grep -q "is running" && break; sleep 0.5; done
lpstat -p PDF >/dev/null 2>&1 || lpadmin -p PDF -v cups-pdf:/ -m lsb/usr/cups-pdf/CUPS-PDF_opt.ppd -E
lpadmin -d PDF
lpstat -d
