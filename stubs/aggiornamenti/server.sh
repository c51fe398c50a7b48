#!/usr/bin/env bash
# Stand-in del server aggiornamenti (https://updates.example/pagine/utility/gestorecommesse/):
# il server vero non e' raggiungibile. Fa puntare updates.example a 127.0.0.1 (/etc/hosts), crea
# un certificato per quel nome, lo fa accettare al sistema (update-ca-certificates) e a Mono
# (cert-sync a ogni avvio: quello che update-ca-certificates richiama, quando un certificato nuovo
# sostituisce il vecchio con lo stesso nome, toglie anche il nuovo dallo store di Mono)
# e serve in HTTPS la cartella $GC_AGGIORNAMENTI (openssl s_server -WWW):
#   pagine/utility/gestorecommesse/versione.php    pagina con la versione tra altro testo
#   pagine/utility/gestorecommesse/GestoreCommesse.exe
# Uso: server.sh start [versione] | stop      (serve i privilegi di root)
set -eu
host=updates.example
base=${GC_AGGIORNAMENTI:-/tmp/gc-aggiornamenti}
pagine="$base/www/pagine/utility/gestorecommesse"
radice=$(cd "$(dirname "$0")/../.." && pwd)

ferma() {
    if [ -f "$base/server.pid" ]; then
        kill "$(cat "$base/server.pid")" 2>/dev/null || true
        rm -f "$base/server.pid"
    fi
}

case "${1:-}" in
start)
    ferma
    mkdir -p "$pagine"
    grep -qE "^127\.0\.0\.1[[:space:]]+$host\$" /etc/hosts || echo "127.0.0.1 $host" >> /etc/hosts
    if [ ! -f "$base/server.crt" ]; then
        openssl req -x509 -newkey rsa:2048 -nodes -days 365 -subj "/CN=$host" \
            -addext "subjectAltName=DNS:$host" -keyout "$base/server.key" -out "$base/server.crt" 2>/dev/null
    fi
    if ! cmp -s "$base/server.crt" /usr/local/share/ca-certificates/gc-aggiornamenti.crt; then
        cp "$base/server.crt" /usr/local/share/ca-certificates/gc-aggiornamenti.crt
        update-ca-certificates >/dev/null 2>&1
    fi
    cert-sync /etc/ssl/certs/ca-certificates.crt >/dev/null 2>&1
    printf '<html><body>GestoreCommesse - versione pubblicata: %s</body></html>\n' "${2:-20991231.2359}" > "$pagine/versione.php"
    exe="$radice/src/bin/Debug/net48/GestoreCommesse.exe"
    [ -f "$exe" ] && cp "$exe" "$pagine/GestoreCommesse.exe"
    cd "$base/www"
    nohup openssl s_server -quiet -WWW -accept 443 -cert "$base/server.crt" -key "$base/server.key" >"$base/server.log" 2>&1 &
    echo $! > "$base/server.pid"
    sleep 0.5
    ;;
stop)
    ferma
    ;;
*)
    echo "uso: $0 start [versione] | stop" >&2
    exit 2
    ;;
esac
