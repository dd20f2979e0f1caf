#!/bin/bash
# Servizi di prova di SytaVan: un cluster PostgreSQL privato su 127.0.0.1:PG_PORTA con i dati di
# stubs/seed, e stubs/TdsServer, lo stand-in di SQL Server, su 127.0.0.1:TDS_PORTA.
# Uso: stubs/servizi.sh [--reseed]   (--reseed ricarica i dati di prova)
set -e
QUI="$(cd "$(dirname "$0")" && pwd)"
export PG_PORTA="${PG_PORTA:-54330}" TDS_PORTA="${TDS_PORTA:-14330}" PG_UTENTE="${PG_UTENTE:-postgres}"
PG_DATI="${PG_DATI:-/tmp/sytavan-pg}"
PGBIN="$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -1)"
come() { if [ "$(id -u)" = 0 ]; then runuser -u postgres -- "$@"; else "$@"; fi; }
psql_() { PGOPTIONS="-c client_min_messages=warning" psql -v ON_ERROR_STOP=1 -q -h 127.0.0.1 -p "$PG_PORTA" -U "$PG_UTENTE" "$@"; }
porta_aperta() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }

if [ ! -f "$PG_DATI/PG_VERSION" ]; then
    mkdir -p "$PG_DATI"
    [ "$(id -u)" = 0 ] && chown postgres "$PG_DATI"
    come "$PGBIN/initdb" -A trust -U "$PG_UTENTE" -E UTF8 --locale=C.UTF-8 -D "$PG_DATI" > /dev/null
fi
if ! porta_aperta "$PG_PORTA"; then
    come "$PGBIN/pg_ctl" -s -w -D "$PG_DATI" -l "$PG_DATI/server.log" \
        -o "-p $PG_PORTA -k $PG_DATI -c listen_addresses=127.0.0.1" start
fi

if [ "$1" = "--reseed" ] || ! psql_ -d postgres -tAc "SELECT 1 FROM pg_database WHERE datname = 'sytacfg'" | grep -q 1; then
    for DB in sytacfg ditta1 ditta2; do
        psql_ -d postgres -c "DROP DATABASE IF EXISTS $DB WITH (FORCE)" -c "CREATE DATABASE $DB"
        psql_ -d "$DB" -f "$QUI/seed/funzioni.sql"
    done
    psql_ -d sytacfg -v porta="$TDS_PORTA" -f "$QUI/seed/cfg.sql"
    psql_ -d ditta1 -f "$QUI/seed/azienda.sql"
    psql_ -d ditta2 -f "$QUI/seed/azienda.sql" -f "$QUI/seed/ditta2.sql"
fi

if ! porta_aperta "$TDS_PORTA"; then
    dotnet build -nologo -v q -c Release "$QUI/TdsServer" -o "$QUI/TdsServer/bin/out" > /dev/null
    nohup dotnet "$QUI/TdsServer/bin/out/TdsServer.dll" > /tmp/sytavan-tds.log 2>&1 &
    for _ in $(seq 50); do porta_aperta "$TDS_PORTA" && break; sleep 0.2; done
    porta_aperta "$TDS_PORTA" || { cat /tmp/sytavan-tds.log; exit 1; }
fi
