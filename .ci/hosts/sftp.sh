#!/usr/bin/env bash
# SFTP host for the sftp delivery: a second OpenSSH sshd on 127.0.0.1:2222 (RM_SFTP_PORT) with
# its own config and ed25519 host key, serving only SFTP (internal-sftp, chroot /srv/rm-sftp;
# writable /upload) to the local user rmsftp, by password (rmsftp-pass) or by key. Idempotent.
# Files in /etc/requestmanager-sftp:
#   id_rsa            the client private key (PEM, no passphrase) accepted for rmsftp
#   hostkey.md5       the server key's MD5 fingerprint as hex pairs (aa:bb:...), the form
#                     ModularDeliveryService compares with a destination's hostKeyFingerprint
# Uploaded files appear under /srv/rm-sftp/upload (remote path /upload/...).
set -euo pipefail
export DEBIAN_FRONTEND=noninteractive
DIR=/etc/requestmanager-sftp
PORT="${RM_SFTP_PORT:-2222}"
USERNAME=rmsftp
command -v /usr/sbin/sshd >/dev/null 2>&1 && command -v ssh-keygen >/dev/null 2>&1 || {
    apt-get update
    apt-get install -y openssh-server openssh-client
}
mkdir -p "$DIR/authorized_keys" /run/sshd
chmod 755 "$DIR" "$DIR/authorized_keys"
id "$USERNAME" >/dev/null 2>&1 || useradd -M -d /srv/rm-sftp -s /usr/sbin/nologin "$USERNAME"
echo "$USERNAME:rmsftp-pass" | chpasswd
mkdir -p /srv/rm-sftp/upload
chown root:root /srv/rm-sftp && chmod 755 /srv/rm-sftp
chown "$USERNAME:$USERNAME" /srv/rm-sftp/upload
[ -s "$DIR/ssh_host_ed25519_key" ] || ssh-keygen -q -t ed25519 -N "" -f "$DIR/ssh_host_ed25519_key"
[ -s "$DIR/id_rsa" ] || ssh-keygen -q -t rsa -b 2048 -m PEM -N "" -f "$DIR/id_rsa"
chmod 600 "$DIR/id_rsa"
cp "$DIR/id_rsa.pub" "$DIR/authorized_keys/$USERNAME" && chmod 644 "$DIR/authorized_keys/$USERNAME"
ssh-keygen -l -E md5 -f "$DIR/ssh_host_ed25519_key.pub" | awk '{print $2}' | sed 's/^MD5://' > "$DIR/hostkey.md5"
cat > "$DIR/sshd_config" <<CONF
Port $PORT
ListenAddress 127.0.0.1
HostKey $DIR/ssh_host_ed25519_key
PidFile /run/requestmanager-sftp.pid
AuthorizedKeysFile $DIR/authorized_keys/%u
PasswordAuthentication yes
PubkeyAuthentication yes
KbdInteractiveAuthentication no
UsePAM no
AllowUsers $USERNAME
Subsystem sftp internal-sftp
ChrootDirectory /srv/rm-sftp
ForceCommand internal-sftp
AllowTcpForwarding no
X11Forwarding no
CONF
/usr/sbin/sshd -t -f "$DIR/sshd_config"
if [ -s /run/requestmanager-sftp.pid ] && kill -0 "$(cat /run/requestmanager-sftp.pid)" 2>/dev/null; then
    kill -HUP "$(cat /run/requestmanager-sftp.pid)"
    echo "sftp: already running on 127.0.0.1:$PORT (config reloaded)"
else
    /usr/sbin/sshd -f "$DIR/sshd_config"
    echo "sftp: sshd on 127.0.0.1:$PORT, user $USERNAME, host key MD5 $(cat "$DIR/hostkey.md5")"
fi
