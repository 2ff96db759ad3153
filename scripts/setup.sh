#!/usr/bin/env bash
# Installs from Debian what a clean machine lacks to build, run and test TelraVex.
set -e
export DEBIAN_FRONTEND=noninteractive
SUDO=$([ "$(id -u)" = 0 ] || echo sudo)
need=""
for p in mono-complete xvfb xauth ca-certificates-mono mariadb-server python3-aiosmtpd openssl trayer xdotool; do
  dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"
done
if [ -n "$need" ]; then
  $SUDO apt-get update -q
  $SUDO apt-get install -y -q --no-install-recommends $need
fi

# Host names the code calls, all on this machine.
ROOT=$(cd "$(dirname "$0")/.." && pwd)
NAMES="copier.example copier_cm.copier.example www.copier_cm.copier.example software.example updates.example
  srv1.synchro-portal.example srv1.sync-host.example srv2.sync-host.example srv3.sync-host.example
  upload.vendor.example dp.vendor.example mailservices.example printshop.example"
for i in $(seq 10); do NAMES="$NAMES srv$i.files.example"; done
for n in $NAMES; do
  grep -qE "^127\.0\.0\.1\s+$n(\s|$)" /etc/hosts || echo "127.0.0.1 $n" | $SUDO tee -a /etc/hosts >/dev/null
done

# A local certificate authority, trusted system-wide (and by Mono through ca-certificates-mono), and one server certificate for all names.
TLS=/var/lib/telravex-standin/tls   # machine-wide, so every checkout serves the certificate the system trusts
if [ ! -f "$TLS/server.crt" ] || [ ! -f /usr/local/share/ca-certificates/telravex-standin-ca.crt ]; then
  $SUDO mkdir -p "$TLS"; $SUDO chown "$(id -u)" "$TLS"
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=TelraVex stand-in CA" \
    -keyout "$TLS/ca.key" -out "$TLS/ca.crt" 2>/dev/null
  SAN=$(for n in $NAMES; do printf 'DNS:%s,' "$n"; done)
  openssl req -newkey rsa:2048 -nodes -subj "/CN=copier.example" -keyout "$TLS/server.key" -out "$TLS/server.csr" 2>/dev/null
  printf 'subjectAltName=%s\nbasicConstraints=CA:FALSE\nextendedKeyUsage=serverAuth\n' "${SAN%,}" >"$TLS/ext.cnf"
  openssl x509 -req -in "$TLS/server.csr" -CA "$TLS/ca.crt" -CAkey "$TLS/ca.key" -CAcreateserial -days 3650 \
    -extfile "$TLS/ext.cnf" -out "$TLS/server.crt" 2>/dev/null
  $SUDO cp "$TLS/ca.crt" /usr/local/share/ca-certificates/telravex-standin-ca.crt
  $SUDO update-ca-certificates >/dev/null 2>&1
  $SUDO cert-sync /etc/ssl/certs/ca-certificates.crt >/dev/null 2>&1
fi
