#!/usr/bin/env bash
# GPS receiver stand-in: plays an NMEA file, over and over, into the FIFO COMn in the port folder
# that KERNEL32_COM_DIR names, as a receiver on a serial line would: each line CR LF ended and a
# pause of about a second after each $GPGGA. When the reader closes the port, it waits for the
# next reader and goes on from the next line.
# Usage: KERNEL32_COM_DIR=folder gps-receiver.sh file.nmea [COMn]   (COMn defaults to COM1)
set -u
nmea=$1
port=$KERNEL32_COM_DIR/${2:-COM1}
[[ -p $port ]] || mkfifo "$port" || exit 1
trap '' PIPE
while :; do
  while IFS= read -r line || [[ -n $line ]]; do
    line=${line%$'\r'}
    until printf '%s\r\n' "$line" 2>/dev/null >&3; do
      exec 3>&- 3>"$port"
    done
    [[ $line == '$GPGGA'* ]] && sleep 1
  done < "$nmea"
done
