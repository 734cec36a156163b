#!/bin/bash
# Email as PDF with an Outlook: starts the Outlook host example (031) on the same desktop install as the Word host, as a
# process named Outlook (a copy of the mono binary: Mono names a process after its executable), then the Word host as
# the lead's run does (a desktop program brilalio, the OPEN_AND_UPDATE_DOCUMENT request named with Word's PID), which
# clicks the buttons given. Outlook writes the items it then holds to $R/items.
#   bash run-with-outlook.sh <root made by make-instance.sh> <request.xml> <buttons...>
R=$(realpath "$1"); REQFILE=$2; shift 2
HERE=$(cd "$(dirname "$0")" && pwd); O=$HERE/../031_DalvaZa.Host/bin/Debug/net48
export MONO_TRACE_LISTENER=Console.Error MONO_REGISTRY_PATH=$R/registry XDG_DATA_HOME=$R/local XDG_CONFIG_HOME=$R/config AppData=$R/config LocalAppData=$R/local MONO_IOMAP=all
K="$R/registry/LocalMachine/software/microsoft/windows/currentversion/app paths/outlook.exe"; mkdir -p "$K"
printf '<values>\n<value name="" type="string">%s</value>\n</values>\n' "$O/Microsoft.Office.Interop.Outlook.dll" > "$K/values.xml"
M=$R/local/NordeDor/User/3f1d2c4b-5a69-4e7d-8c1b-0a2b3c4d5e6f/Data/Matters; mkdir -p $M  # the desktop program's matter list
[ -f $M/MatterList.xml ] || echo '<Matters><Matter guid="7a1b2c3d-0000-4000-8000-000000000042"><FileNumber>2026/0042</FileNumber><DeleteCode>0</DeleteCode></Matter></Matters>' > $M/MatterList.xml
REQ=$R/local/NordeDor/CDE/8c7d6e5f-4a3b-4c2d-9e1f-0a1b2c3d4e5f/LEAP2Office
cp /bin/sleep $R/brilalio; $R/brilalio 300 & DESK=$!
cp "$(readlink -f "$(command -v mono)")" $R/Outlook; mkdir -p $R/items
( cd $O && exec xvfb-run -a $R/Outlook DalvaZaHost.exe $R/items ${OUTLOOK_SECONDS:-100} > $R/outlook.log 2>&1 ) & OUT=$!
sleep ${DELAY:-15}
( sleep 10; mkdir -p $REQ/Request; P=$(grep -o '<PID>[0-9]*' /usr/share/RenmeNia/Cloud/CDE/Word.xml | tail -1 | cut -c6-); cp $REQFILE $REQ/Request/${P}_$RANDOM.xml ) &
( cd $HERE/bin/Debug/net48 && timeout ${TMO:-150} xvfb-run -a mono JaltaNixHost.exe - "$@" > $R/word.log 2>&1 )
wait $OUT; kill $DESK
echo "--- Word"; grep -E '^(add-in active|opened|clicked|  text)' $R/word.log
echo "--- Outlook"; grep -E '^(add-in active|Outlook \(process|items:|  .*\(.*Item.*\) categories|    attachment)' $R/outlook.log
echo "--- Outlook's items"; for f in $R/items/*.xml; do echo "$f"; cat "$f"; echo; done
