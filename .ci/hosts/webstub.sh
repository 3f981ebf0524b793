#!/usr/bin/env bash
# Certificate for the web stand-in (stubs/web_stub.py --https): a self-signed certificate for
# localhost / 127.0.0.1, trusted by the system and by Mono's store (cert-sync), so the service's
# HTTPS calls (OData source, webhooks) succeed. Idempotent. The stub itself is started by the tests
# (or by hand: README, "Hosts and stand-ins"); this script only makes and trusts the certificate.
# Files: /etc/requestmanager-stub/localhost.crt and localhost.key (RM_STUB_CERT_DIR overrides).
set -euo pipefail
export DEBIAN_FRONTEND=noninteractive
DIR="${RM_STUB_CERT_DIR:-/etc/requestmanager-stub}"
command -v openssl >/dev/null 2>&1 && command -v python3 >/dev/null 2>&1 && command -v cert-sync >/dev/null 2>&1 \
    && command -v update-ca-certificates >/dev/null 2>&1 || {
    apt-get update
    apt-get install -y openssl python3 ca-certificates ca-certificates-mono
}
mkdir -p "$DIR"
if [ ! -s "$DIR/localhost.crt" ] || [ ! -s "$DIR/localhost.key" ]; then
    openssl req -x509 -newkey rsa:2048 -nodes -sha256 -days 3650 \
        -keyout "$DIR/localhost.key" -out "$DIR/localhost.crt" -subj "/CN=localhost" \
        -addext "subjectAltName=DNS:localhost,IP:127.0.0.1" \
        -addext "basicConstraints=critical,CA:TRUE" \
        -addext "keyUsage=critical,digitalSignature,keyEncipherment,keyCertSign" \
        -addext "extendedKeyUsage=serverAuth" >/dev/null 2>&1
    chmod 644 "$DIR/localhost.key"
fi
cp "$DIR/localhost.crt" /usr/local/share/ca-certificates/requestmanager-stub-localhost.crt
update-ca-certificates >/dev/null 2>&1 || true
cert-sync /etc/ssl/certs/ca-certificates.crt >/dev/null
echo "webstub: certificate $DIR/localhost.crt trusted (system and Mono store)"
