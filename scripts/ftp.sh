#!/bin/sh
# Starts the FTP server for picture uploads (python3-pyftpdlib) in the background on 127.0.0.1:2121,
# account lorvatia/lorvatia, folder /tmp/lorvatia-ftp/root. Usage: scripts/ftp.sh [stop]
RUN=/tmp/lorvatia-ftp
PORT=${FTP_PORT:-2121}
mkdir -p "$RUN/root/images/opacmemberimages" "$RUN/root/imageslip/signature"
if [ -f "$RUN/ftp.pid" ]; then
    kill "$(cat "$RUN/ftp.pid")" 2>/dev/null || true
    rm -f "$RUN/ftp.pid"
fi
[ "$1" = "stop" ] && exit 0
nohup /usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p "$PORT" -u lorvatia -P lorvatia -d "$RUN/root" -w >"$RUN/ftp.log" 2>&1 &
echo $! >"$RUN/ftp.pid"
i=0
until /usr/bin/python3 -c "import ftplib; ftplib.FTP().connect('127.0.0.1', $PORT)" 2>/dev/null; do
    i=$((i + 1))
    if [ $i -ge 50 ]; then echo "FTP server did not answer; see $RUN/ftp.log" >&2; exit 1; fi
    sleep 0.2
done
echo "FTP server is up on ftp://127.0.0.1:$PORT (folder $RUN/root)"
