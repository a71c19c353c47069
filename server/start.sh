#!/usr/bin/env bash
# Builds and starts the server: mod-mono-server4 with the site, Apache on https://127.0.0.1:4444/.
# On a new machine it asks the management page for the root CA first, as an administrator would,
# then turns client certificate verification on against that root.
set -euo pipefail
export SOLMEREN_ROOT=$(cd "$(dirname "$0")/.." && pwd)
export SOLMEREN_RUN=$SOLMEREN_ROOT/run
cd "$SOLMEREN_ROOT"
mkdir -p run
dotnet build site/SOLMEREN.vbproj -nologo -v quiet -clp:ErrorsOnly
dotnet build stubs/SqlServer/SqlServer.vbproj -nologo -v quiet -clp:ErrorsOnly
[ -f site/Setup.Ini ] || printf '[SOLMEREN-DP]\r\nDeployShare=%s\r\n' "$SOLMEREN_ROOT/deploy" > site/Setup.Ini
[ -f run/server.key ] || openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=localhost" \
    -addext "subjectAltName=IP:127.0.0.1,DNS:localhost" -keyout run/server.key -out run/server.crt 2>/dev/null

start_mono() {
    rm -f run/mod_mono.sock
    (umask 000; MONO_IOMAP=all MOD_MONO_CCV=apache LD_LIBRARY_PATH="$SOLMEREN_ROOT/site/bin" \
        setsid mod-mono-server4 --filename run/mod_mono.sock --applications "/:$SOLMEREN_ROOT/site" --nonstop \
        >> run/mod-mono.log 2>&1 < /dev/null & echo $! > run/mod-mono.pid)
    for _ in $(seq 60); do [ -S run/mod_mono.sock ] && break; sleep 0.5; done
}
start_apache() {
    apache2 -f "$SOLMEREN_ROOT/server/apache.conf" "$@" -k start
    for _ in $(seq 60); do curl -sk -o /dev/null https://127.0.0.1:4444/Certificates.aspx && break; sleep 0.5; done
}

root_cer="site/Certificates/SOLMEREN-Deploy Root.Cer"
if [ ! -f "$root_cer" ]; then
    # A root CA or SSL certificate that another checkout left in Mono's machine stores would stop
    # the management page from making this checkout's own.
    for f in /usr/share/.mono/certs/Trust/*.cer /usr/share/.mono/certs/My/*.cer; do
        if grep -q "SOLMEREN-Deploy Root" "$f" 2>/dev/null; then rm -f "$f"; fi
    done
    start_mono
    start_apache
    curl -sk -o /dev/null https://127.0.0.1:4444/Default.aspx
    for _ in $(seq 120); do [ -f "$root_cer" ] && break; sleep 1; done
    bash server/stop.sh
fi
openssl x509 -inform DER -in "$root_cer" -out run/root.pem
# The SQL Server stand-in, with the login that deploy/Schedule/System.ini names (its password encrypted there).
setsid mono stubs/SqlServer/bin/SqlServer.exe --port 1433 --database SOLMEREN-Deploy --file run/SOLMEREN-Deploy.sqlite \
    --schema database/schema.sql --user "${SOLMEREN_SQL_USER:-SOLMEREN-Deploy}" --password "${SOLMEREN_SQL_PASSWORD:-Deploy-Inventory-1}" \
    > run/sqlserver.log 2>&1 < /dev/null & echo $! > run/sqlserver.pid
for _ in $(seq 40); do grep -q listening run/sqlserver.log && break; sleep 0.5; done

start_mono
start_apache -D CLIENTCERT
echo "SOLMEREN server on https://127.0.0.1:4444/"
