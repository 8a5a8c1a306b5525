#!/bin/sh
# Starts the FTP server that payment slips and signatures are sent to (Web.config FtpImageUrl,
# FtpUsr, FtpPwd): Debian's python3-pyftpdlib on 127.0.0.1:2121, root /tmp/lorvatia/ftp.
# Usage: scripts/ftp.sh [stop]
RUN=/tmp/lorvatia
if [ -f "$RUN/ftp.pid" ]; then
    kill "$(cat "$RUN/ftp.pid")" 2>/dev/null || true
    rm -f "$RUN/ftp.pid"
fi
[ "$1" = "stop" ] && exit 0
mkdir -p "$RUN/ftp/imageslip/signature"
nohup /usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p 2121 -u lorvatia -P lorvatia -d "$RUN/ftp" -w >"$RUN/ftp.log" 2>&1 &
echo $! >"$RUN/ftp.pid"
echo "FTP server on ftp://127.0.0.1:2121/ ($RUN/ftp)"
