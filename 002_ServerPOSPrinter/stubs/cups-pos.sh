#!/bin/sh
# Starts CUPS, if it is not running, with a raw queue (default POS) whose jobs the posfile
# backend writes as files into a folder (default /var/spool/pos-output). Needs root.
set -e
queue=${1:-POS}
out=${2:-/var/spool/pos-output}
install -m 700 "$(dirname "$0")/posfile" /usr/lib/cups/backend/posfile
mkdir -p "$out"
lpstat -r | grep -q "scheduler is running" || cupsd
for i in $(seq 50); do lpstat -r | grep -q "scheduler is running" && break; sleep 0.2; done
lpadmin -p "$queue" -E -v "posfile:$out"
echo "CUPS queue $queue prints to $out"
