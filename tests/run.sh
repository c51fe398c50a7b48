#!/usr/bin/env bash
# Compila programma e test, avvia MariaDB (cartella dati e socket propri, porta di loopback)
# e Xvfb, esegue i test xunit sotto Mono e stampa "N passed, N failed".
set -u
radice=$(cd "$(dirname "$0")/.." && pwd)
cd "$radice"
dotnet build tests/GestoreCommesse.Tests.vbproj -v q -nologo || exit 1

lavoro=$(mktemp -d /tmp/gc-test.XXXXXX)
porta=${GC_TEST_MYSQL_PORT:-33307}
display=:${GC_TEST_DISPLAY:-97}
pulizia() {
    [ -f "$lavoro/mysqld.pid" ] && kill "$(cat "$lavoro/mysqld.pid")" 2>/dev/null
    [ -n "${pid_xvfb:-}" ] && kill "$pid_xvfb" 2>/dev/null
    [ -f stubs/aggiornamenti/server.sh ] && bash stubs/aggiornamenti/server.sh stop >/dev/null 2>&1
    sleep 1; rm -rf "$lavoro"
}
trap pulizia EXIT

mariadb-install-db --user=root --datadir="$lavoro/dati" --auth-root-authentication-method=normal >"$lavoro/install.log" 2>&1 || { cat "$lavoro/install.log"; exit 1; }
mariadbd --user=root --datadir="$lavoro/dati" --socket="$lavoro/mysqld.sock" --pid-file="$lavoro/mysqld.pid" \
    --bind-address=127.0.0.1 --port="$porta" --skip-name-resolve >"$lavoro/mysqld.log" 2>&1 &
for i in $(seq 1 60); do mariadb -uroot --socket="$lavoro/mysqld.sock" -e "SELECT 1" >/dev/null 2>&1 && break; sleep 0.5; done
mariadb -uroot --socket="$lavoro/mysqld.sock" -e "CREATE DATABASE gestorecommesse_test CHARACTER SET utf8mb4;
  DELETE FROM mysql.global_priv WHERE User = ''; FLUSH PRIVILEGES;
  CREATE USER 'gc_test'@'%' IDENTIFIED BY 'gc_test_pwd';
  GRANT ALL PRIVILEGES ON gestorecommesse_test.* TO 'gc_test'@'%';" || exit 1

Xvfb "$display" -screen 0 1280x900x24 >/dev/null 2>&1 &
pid_xvfb=$!
[ -f stubs/aggiornamenti/server.sh ] && { bash stubs/aggiornamenti/server.sh start 20260520.1551 >"$lavoro/aggiornamenti.log" 2>&1 || cat "$lavoro/aggiornamenti.log"; }

# Il runner gira dalla cartella dei test: li' e' la BaseDirectory del programma (7z, Risorse, config)
pacchetti=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
cp "$pacchetti"/xunit.runner.console/2.9.3/tools/net48/*.* tests/bin/Debug/net48/
DISPLAY=$display MONO_IOMAP=all GC_TEST_MYSQL_PORT=$porta \
    mono tests/bin/Debug/net48/xunit.console.exe tests/bin/Debug/net48/GestoreCommesse.Tests.dll -noappdomain -parallel none "$@" 2>&1 | tee "$lavoro/xunit.log"
esito=${PIPESTATUS[0]}
riepilogo=$(grep -E "^=== TEST EXECUTION SUMMARY ===" -A2 "$lavoro/xunit.log" | grep -oE "Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+, Skipped: [0-9]+" | tail -1)
totale=$(echo "$riepilogo" | sed -E 's/Total: ([0-9]+).*/\1/')
falliti=$(echo "$riepilogo" | sed -E 's/.*Failed: ([0-9]+).*/\1/')
saltati=$(echo "$riepilogo" | sed -E 's/.*Skipped: ([0-9]+).*/\1/')
if [ -z "$riepilogo" ]; then echo "0 passed, 1 failed"; exit 1; fi
echo "$((totale - falliti - saltati)) passed, $falliti failed, $saltati skipped"
exit "$esito"
