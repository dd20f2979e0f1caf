#!/bin/bash
# Avvio di SytaVan sui servizi di prova: PostgreSQL e lo stand-in di SQL Server (servizi.sh), i
# profili di esempio accanto all'exe, lo stand-in di notepad.exe nel PATH; sotto xvfb-run se
# manca DISPLAY. Il profilo codificato punta sempre alla porta 14330.
set -e
QUI="$(cd "$(dirname "$0")" && pwd)"
export TDS_PORTA="${TDS_PORTA:-14330}"
"$QUI/servizi.sh"
dotnet build -nologo -v q "$QUI/../src/SytaVan.vbproj" > /dev/null
dotnet build -nologo -v q "$QUI/Notepad" -o "$QUI/Notepad/bin/out" > /dev/null
chmod +x "$QUI/Notepad/bin/out/notepad.exe"
BIN="$QUI/../src/bin/Debug/net48"
sed "s/127\.0\.0\.1,14330/127.0.0.1,$TDS_PORTA/" "$QUI/profili/SytaVan.cfg" > "$BIN/SytaVan.cfg"
cp "$QUI/profili/SytaVan_codificato.cfg" "$BIN/"
export PATH="$QUI/Notepad/bin/out:$PATH" MONO_IOMAP=all
cd "$BIN"
if [ -n "$DISPLAY" ]; then exec mono SytaVan.exe; else exec xvfb-run -a mono SytaVan.exe; fi
