#!/bin/bash
# Stand-in for the user's printer: starts CUPS when it is not running and adds a PDF queue
# (Debian's cups and printer-driver-cups-pdf) with pdpd-printer.ppd as the default printer,
# so that Mono's System.Drawing finds a printer and its paper sizes.
set -e
here="$(cd "$(dirname "$0")" && pwd)"
running() { [ "$(lpstat -r 2>/dev/null)" = "scheduler is running" ]; }
if ! running; then
    cupsd
    for i in $(seq 1 50); do running && break; sleep 0.2; done
fi
lpadmin -p pdpd -E -v cups-pdf:/ -P "$here/pdpd-printer.ppd"
lpadmin -d pdpd
