#!/usr/bin/env bash
# Starts every stand-in WeldaTix needs here, idempotently (all of them are stand-ins, see README):
# the ERP database (PostgreSQL), the partner platforms' HTTP stand-in on port 80 with TLS for C2 on
# 443 (socat), the FTP server (pyftpdlib) on port 21, /etc/hosts entries and a local CA.
# Folders: $WELDATIX_STANDINS (default /tmp/weldatix-standins) holds partners/ (orders given to the
# partner stand-in, received/ what it got), ftp/ (the FTP root, user ftpuser / ftppass) and tls/.
# Installs nothing: .ci/run installs the Debian packages it uses.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
state=${WELDATIX_STANDINS:-/tmp/weldatix-standins}
mkdir -p "$state/partners/received" "$state/ftp" "$state/tls"

"$here/erp/setup-db.sh" weldatix weldatix weldatix

for host in api.smartstockist.in pilsearch.com connect.liveconnect.in www.google.com google.com; do
    grep -qE "^127\.0\.0\.1\s+$host\s*$" /etc/hosts || echo "127.0.0.1 $host" >> /etc/hosts
done

tls=$state/tls
if [ ! -f "$tls/server.pem" ]; then
    openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=WeldaTix stand-in CA" \
        -keyout "$tls/ca.key" -out "$tls/ca.crt" 2>/dev/null
    openssl req -newkey rsa:2048 -nodes -subj "/CN=connect.liveconnect.in" \
        -keyout "$tls/server.key" -out "$tls/server.csr" 2>/dev/null
    printf 'subjectAltName=DNS:connect.liveconnect.in\n' > "$tls/san.ext"
    openssl x509 -req -in "$tls/server.csr" -CA "$tls/ca.crt" -CAkey "$tls/ca.key" -CAcreateserial \
        -days 3650 -extfile "$tls/san.ext" -out "$tls/server.crt" 2>/dev/null
    cat "$tls/server.key" "$tls/server.crt" > "$tls/server.pem"
fi
if ! cmp -s "$tls/ca.crt" /usr/local/share/ca-certificates/weldatix-standin-ca.crt; then
    cp "$tls/ca.crt" /usr/local/share/ca-certificates/weldatix-standin-ca.crt
    update-ca-certificates >/dev/null 2>&1
    cert-sync --quiet /etc/ssl/certs/ca-certificates.crt >/dev/null
fi

# The servers keep the folder they start in as their own: start them in the state folder, which stays.
cd "$state"
running() { pgrep -f "$1" >/dev/null; }
if ! running "Partners.exe"; then
    dotnet build -v q -nologo "$here/partners/Partners.vbproj" -o "$state/bin" >/dev/null
    nohup mono "$state/bin/Partners.exe" "$state/partners" > "$state/partners.log" 2>&1 &
fi
running "socat.*:443" || nohup socat "openssl-listen:443,reuseaddr,fork,cert=$tls/server.pem,verify=0" tcp:127.0.0.1:80 > "$state/socat.log" 2>&1 &
running "pyftpdlib -p 21" || nohup /usr/bin/python3 -m pyftpdlib -p 21 -d "$state/ftp" -u ftpuser -P ftppass -w > "$state/ftp.log" 2>&1 &
for i in $(seq 30); do
    curl -s -o /dev/null http://www.google.com/ && curl -s -o /dev/null https://connect.liveconnect.in/ && break
    sleep 1
done
