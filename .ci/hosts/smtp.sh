#!/usr/bin/env bash
# SMTP host for the mail jobs (delivery, service alerts, review mail): stubs/smtp_host.py on
# Debian's python3-aiosmtpd, 127.0.0.1:2525 (RM_SMTP_PORT), STARTTLS with a certificate for
# localhost / 127.0.0.1 trusted by the system and by Mono's store (cert-sync), AUTH after TLS as
# rm-mail / rm-mail-pass. Each received message is written to /var/lib/requestmanager-smtp/mail
# (RM_SMTP_DIR) as <time>-<n>.eml with X-Envelope-From/-To lines first. Idempotent.
set -euo pipefail
export DEBIAN_FRONTEND=noninteractive
HERE="$(cd "$(dirname "$0")/../.." && pwd)"
CERTS=/etc/requestmanager-smtp
MAIL="${RM_SMTP_DIR:-/var/lib/requestmanager-smtp/mail}"
PORT="${RM_SMTP_PORT:-2525}"
PIDFILE=/run/requestmanager-smtp.pid
dpkg -s python3-aiosmtpd ca-certificates-mono openssl >/dev/null 2>&1 || {
    apt-get update
    apt-get install -y python3-aiosmtpd ca-certificates ca-certificates-mono openssl
}
mkdir -p "$CERTS" "$MAIL"
if [ ! -s "$CERTS/localhost.crt" ] || [ ! -s "$CERTS/localhost.key" ]; then
    openssl req -x509 -newkey rsa:2048 -nodes -sha256 -days 3650 \
        -keyout "$CERTS/localhost.key" -out "$CERTS/localhost.crt" -subj "/O=RequestManager SMTP host/CN=localhost" \
        -addext "subjectAltName=DNS:localhost,IP:127.0.0.1" \
        -addext "basicConstraints=critical,CA:TRUE" \
        -addext "keyUsage=critical,digitalSignature,keyEncipherment,keyCertSign" \
        -addext "extendedKeyUsage=serverAuth" >/dev/null 2>&1
fi
cp "$CERTS/localhost.crt" /usr/local/share/ca-certificates/requestmanager-smtp-localhost.crt
update-ca-certificates >/dev/null 2>&1 || true
cert-sync /etc/ssl/certs/ca-certificates.crt >/dev/null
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
