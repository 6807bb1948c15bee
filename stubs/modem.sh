#!/bin/bash
# Stand-in for the serial device (not part of the program): the modem and the meter at the
# far end of the line. It reads CR-ended commands on standard input and answers with CR LF
# on standard output. Run by socat on a pseudo terminal, or behind a TCP listener as the
# meter that a GPRS connection reaches.

say() { printf '%s\r\n' "$1"; }

shut() {
    kill "$relay" 2>/dev/null
    exec 3<&-
    relay=
}

relay=
while IFS= read -r -d $'\r' line; do
    line=${line//$'\n'/}
    [ -n "$line" ] || continue
    if [ -n "$relay" ]; then
        # a GPRS connection is open: everything but AT+CIPSHUT goes to it
        if [ "$line" = "AT+CIPSHUT" ]; then
            shut
            say "SHUT OK"
        else
            say "$line" >&3
        fi
        continue
    fi
    case $line in
        ATE0 | ATH | AT+CIPSHUT) say OK ;;
        ATD[0-9]*) say "CONNECT 9600" ;;
        AT+CIPSTART=\"TCP\",\"*\",[0-9]*)
            address=${line#*\",\"}
            say OK
            if exec 3<>"/dev/tcp/${address%%\"*}/${address##*,}"; then
                say "CONNECT OK"
                cat <&3 &
                relay=$!
            else
                say "CONNECT FAIL"
            fi 2>/dev/null
            ;;
        TS) say "$(date '+TIME %H:%M:%S DATE %d.%m.%Y')" ;;
        *) say ERROR ;;
    esac
done
[ -z "$relay" ] || shut
