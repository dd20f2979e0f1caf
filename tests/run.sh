#!/bin/bash
# Test di SytaVan: servizi di prova con i dati ricaricati (stubs/servizi.sh --reseed), build di src/
# e dei test, xunit sotto mono e xvfb-run; chiude con "N passed, N failed".
set -e
RADICE="$(cd "$(dirname "$0")/.." && pwd)"
"$RADICE/stubs/servizi.sh" --reseed
if ! dotnet build -nologo -v q "$RADICE/tests/SytaVan.Tests" > /tmp/sytavan-build.log; then
    cat /tmp/sytavan-build.log; echo "0 passed, 1 failed"; exit 1
fi
cd "$RADICE/tests/SytaVan.Tests/bin/Debug/net48"
rm -f risultati.xml Tabciva_* ./*.cfg
MONO_IOMAP=all timeout 900 xvfb-run -a mono xunit.console.exe SytaVan.Tests.dll -noappdomain -parallel none -xml risultati.xml || true
riga="$(grep -o '<assembly [^>]*>' risultati.xml 2>/dev/null || true)"
conta() { echo "$riga" | grep -o " $1=\"[0-9]*\"" | grep -o '[0-9]*' || echo 0; }
PASSATI="$(conta passed)" FALLITI="$(conta failed)" ERRORI="$(conta errors)"
[ -n "$riga" ] || FALLITI=1
echo "$PASSATI passed, $FALLITI failed"
[ "$FALLITI" = 0 ] && [ "$ERRORI" = 0 ]
