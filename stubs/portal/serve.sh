#!/bin/sh
# Stand-in for the portal.example service: serves this folder over HTTPS on port 443 of this machine,
# with client/version.txt (the given version, else 1.0.1) and update.zip (the built program) made here.
# Usage, as root: stubs/portal/serve.sh [version]
cd "$(dirname "$0")"
echo "${1:-1.0.1}" > client/version.txt
(cd ../../src/bin/Debug/net48 && zip -qr - .) > update.zip
crt=/usr/local/share/ca-certificates/portal.example.crt
key=/etc/ssl/private/portal.example.key
if [ ! -f $crt ]; then
    openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj /CN=portal.example \
        -addext subjectAltName=DNS:portal.example -keyout $key -out $crt 2>/dev/null
    update-ca-certificates >/dev/null 2>&1
    cert-sync --quiet /etc/ssl/certs/ca-certificates.crt
fi
grep -q ' portal.example$' /etc/hosts || echo '127.0.0.1 portal.example' >> /etc/hosts
exec openssl s_server -quiet -WWW -accept 443 -cert $crt -key $key
