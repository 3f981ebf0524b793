#!/usr/bin/env bash
# SMTP host for the mail jobs (delivery, service alerts, review mail): stubs/smtp_host.py on
# Debian's python3-aiosmtpd, 127.0.0.1:2525 (RM_SMTP_PORT), STARTTLS with a certificate for
# localhost / 127.0.0.1 trusted by the system and by Mono's store (made by webstub.sh), AUTH after TLS as
# rm-mail / rm-mail-pass. Each received message is written to /var/lib/requestmanager-smtp/mail
# (RM_SMTP_DIR) as <time>-<n>.eml with X-Envelope-From/-To lines first. Idempotent.
set -euo pipefail
export DEBIAN_FRONTEND=noninteractive
HERE="$(cd "$(dirname "$0")/../.." && pwd)"
CERTS="${RM_STUB_CERT_DIR:-/etc/requestmanager-stub}"
MAIL="${RM_SMTP_DIR:-/var/lib/requestmanager-smtp/mail}"
PORT="${RM_SMTP_PORT:-2525}"
PIDFILE=/run/requestmanager-smtp.pid
dpkg -s python3-aiosmtpd >/dev/null 2>&1 || {
    apt-get update
    apt-get install -y python3-aiosmtpd
}
# The certificate for localhost is the web stand-in's, made and trusted by webstub.sh.
bash "$HERE/.ci/hosts/webstub.sh"
mkdir -p "$MAIL"
if [ -s "$PIDFILE" ] && kill -0 "$(cat "$PIDFILE")" 2>/dev/null; then
    echo "smtp: already running (pid $(cat "$PIDFILE")) on 127.0.0.1:$PORT"
    exit 0
fi
nohup /usr/bin/python3 "$HERE/stubs/smtp_host.py" --dir "$MAIL" --port "$PORT" \
    --cert "$CERTS/localhost.crt" --key "$CERTS/localhost.key" --user rm-mail --password rm-mail-pass \
    >/var/log/requestmanager-smtp.log 2>&1 </dev/null &
echo $! > "$PIDFILE"
for _ in $(seq 1 50); do
    (exec 3<>"/dev/tcp/127.0.0.1/$PORT") 2>/dev/null && { echo "smtp: listening on 127.0.0.1:$PORT, mail in $MAIL"; exit 0; }
    sleep 0.2
done
echo "smtp: failed to start, see /var/log/requestmanager-smtp.log" >&2
exit 1
