#!/usr/bin/env bash
# Stand-in for the printer, a device these machines lack: Debian's own CUPS with its Generic
# PostScript driver. Run as root; safe to run twice. Queue ImagePrint (the default) keeps each job
# as the PostScript file $OUT, overwritten by the next job; queue NoDpi is raw and reports no dpi;
# queue Wide is ImagePrint's driver with US Ledger paper (a turned Tabloid, wider than tall) added
# and chosen, and keeps each job as Wide.ps beside $OUT.
set -e
OUT=/var/spool/imageprint/ImagePrint.ps
command -v cupsd >/dev/null && command -v lpadmin >/dev/null ||
  DEBIAN_FRONTEND=noninteractive apt-get install -y cups cups-client
grep -q '^FileDevice Yes' /etc/cups/cups-files.conf || echo 'FileDevice Yes' >> /etc/cups/cups-files.conf
pgrep -x cupsd >/dev/null || cupsd
for i in $(seq 30); do lpstat -r >/dev/null 2>&1 && break; sleep 1; done
mkdir -p "$(dirname "$OUT")"
lpadmin -p ImagePrint -E -v "file:$OUT" -m drv:///sample.drv/generic.ppd
lpadmin -p NoDpi -E -v file:/dev/null -m raw
PPD=$(mktemp)
sed '/^\*[A-Za-z]* Tabloid\//{p;s/Tabloid\/Tabloid/Ledger\/US Ledger/;s/792 1224/1224 792/;s/780 1212/1212 780/}' \
  /etc/cups/ppd/ImagePrint.ppd > "$PPD"
lpadmin -p Wide -E -v "file:$(dirname "$OUT")/Wide.ps" -P "$PPD" -o PageSize=Ledger
rm "$PPD"
lpadmin -d ImagePrint
echo "Stand-in printer ready: default queue ImagePrint prints to $OUT"
