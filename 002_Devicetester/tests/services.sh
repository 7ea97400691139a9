#!/bin/bash
# Starts (start) or stops (stop) what the Devicetester tests need on 127.0.0.1: Debian's snmpd on
# UDP 161 (snmpd.conf beside this script) and sshd on TCP 22 with the test user devtester, whose
# password is devtester-pw (DevicetesterTests.vb uses both). The PIDs are kept in $RUN.
set -e
RUN=${TMPDIR:-/tmp}/devicetester-services
HERE=$(cd "$(dirname "$0")" && pwd)

stop() {
    for d in snmpd sshd; do
        if [ -s "$RUN/$d.pid" ]; then
            kill "$(cat "$RUN/$d.pid")" 2>/dev/null || true
            rm -f "$RUN/$d.pid"
        fi
    done
}

case "$1" in
start)
    stop
    mkdir -p "$RUN" /run/sshd
    id devtester >/dev/null 2>&1 || useradd -m -s /bin/sh devtester
    echo 'devtester:devtester-pw' | chpasswd
    [ -e /etc/ssh/ssh_host_ed25519_key ] || ssh-keygen -A
    MIBS= /usr/sbin/snmpd -C -c "$HERE/snmpd.conf" -p "$RUN/snmpd.pid" -Lf "$RUN/snmpd.log"
    /usr/sbin/sshd -o ListenAddress=127.0.0.1 -o Port=22 -o PasswordAuthentication=yes \
        -o PidFile="$RUN/sshd.pid" -E "$RUN/sshd.log"
    for i in $(seq 50); do
        [ -s "$RUN/snmpd.pid" ] && [ -s "$RUN/sshd.pid" ] && break
        sleep 0.1
    done
    [ -s "$RUN/snmpd.pid" ] && [ -s "$RUN/sshd.pid" ] || { echo "see $RUN/*.log" >&2; exit 1; }
    echo "snmpd $(cat "$RUN/snmpd.pid"), sshd $(cat "$RUN/sshd.pid") on 127.0.0.1"
    ;;
stop)
    stop
    ;;
*)
    echo "usage: $0 start|stop" >&2
    exit 2
    ;;
esac
