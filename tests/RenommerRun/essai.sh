#!/bin/bash
# Tries Renommer as a new user would: a program folder with an old Caltalin.exe, temp/, a staged
# ApplicationTemp/ (also answering as applicationtemp) and renommerapplication/Renommer.exe; the
# UploadServer stand-in runs on 127.0.0.1:8765. Usage: bash tests/RenommerRun/essai.sh [folder]
set -e
ici=$(cd "$(dirname "$0")" && pwd); racine=$(cd "$ici/../.." && pwd)
w=${1:-$(mktemp -d)}; prog=$w/programme
dotnet build -c Release -v q -o "$w/renommer" "$racine/Renommer/src/Renommer.vbproj"
dotnet build -c Release -v q -o "$w/serveur" "$racine/stubs/UploadServer/UploadServer.vbproj"
for v in 1 2; do dotnet build -c Release -v q -p:Version=$v.0.0 -o "$w/caltalin$v" "$ici/Caltalin/Caltalin.vbproj"; done

mkdir -p "$prog/renommerapplication" "$prog/temp" "$prog/plugins" "$prog/ApplicationTemp/plugins"
cp "$w/renommer/Renommer.exe" "$w/renommer/Renommer.exe.config" "$prog/renommerapplication/"
cp "$w/caltalin1/Caltalin.exe" "$prog/"; echo ancien > "$prog/ancien.txt"; echo ancien > "$prog/plugins/module.txt"
cp "$w/caltalin2/Caltalin.exe" "$prog/ApplicationTemp/"; echo nouveau > "$prog/ApplicationTemp/nouveau.txt"
echo nouveau > "$prog/ApplicationTemp/plugins/module.txt"
# The code tests "applicationtemp" and moves "ApplicationTemp": on this file system both must exist.
ln -s ApplicationTemp "$prog/applicationtemp"

(cd "$w" && exec mono serveur/UploadServer.exe) & serveur=$!
trap 'kill $serveur' EXIT
sleep 2
MONO_IOMAP=all xvfb-run -a mono "$prog/renommerapplication/Renommer.exe"
for i in $(seq 20); do [ -f "$prog/demarre.txt" ] && break; sleep 1; done

set -x
[ "$(cat "$prog/demarre.txt")" = 2.0.0.0 ]
[ "$(cat "$prog/nouveau.txt" "$prog/plugins/module.txt")" = $'nouveau\nnouveau' ]
[ "$(cat "$prog/ApplicationOld/ancien.txt" "$prog/ApplicationOld/plugins/module.txt")" = $'ancien\nancien' ]
[ -f "$prog/ApplicationOld/Caltalin_a_supprimer.exe" ]
envoi=$(ls "$w/depot/clients/LogInstallation/")
cmp "$prog/temp/$envoi" "$w/depot/clients/LogInstallation/$envoi"
grep -q "HttpUploader : ParseResult" "$prog/temp/err.txt"
set +x; echo "Renommer: run checked"
