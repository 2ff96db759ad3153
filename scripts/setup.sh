#!/usr/bin/env bash
# Installs from Debian what a clean machine lacks to build, run and test TelraVex.
set -e
export DEBIAN_FRONTEND=noninteractive
SUDO=$([ "$(id -u)" = 0 ] || echo sudo)
need=""
for p in mono-complete xvfb xauth ca-certificates-mono mariadb-server python3-aiosmtpd openssl; do
  dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"
done
if [ -n "$need" ]; then
  $SUDO apt-get update -q
  $SUDO apt-get install -y -q --no-install-recommends $need
fi
