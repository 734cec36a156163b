#!/bin/sh
# Makes a desktop install for a run of the Word or Excel host example under the folder given (as the tests' LeapInstance does):
# Mono's registry (under $ROOT/registry, for MONO_REGISTRY_PATH), the user list, Last.dat, the product variant and the
# version file, the firm and a matter (7a1b2c3d-0000-4000-8000-000000000042). Prints the environment the host is then started with.
#   sh make-instance.sh <root> <path of Microsoft.Office.Interop.Word.dll or .Excel.dll beside the host>
set -e
ROOT=$(realpath -m "$1"); OFFICE=$(realpath "$2")
case "$OFFICE" in *Excel.dll) APP=excel.exe ;; *) APP=winword.exe ;; esac
USER=8c7d6e5f-4a3b-4c2d-9e1f-0a1b2c3d4e5f; INSTANCE=3f1d2c4b-5a69-4e7d-8c1b-0a2b3c4d5e6f
reg() { mkdir -p "$ROOT/registry/LocalMachine/$1"; printf '<values>\n%s\n</values>\n' "$2" > "$ROOT/registry/LocalMachine/$1/values.xml"; }
mkdir -p "$ROOT/app/Database/Resources/ProductVariants/0" "$ROOT/automation" "$ROOT/netclient" "$ROOT/local/NordeDor/User/$INSTANCE/Data/Admin"
reg "software/leap legal software" "<value name=\"ElvoBexApp\" type=\"string\">$ROOT/app</value><value name=\"ElvoBexAppType\" type=\"int\">0</value><value name=\"OfficeAutomationPath\" type=\"string\">$ROOT/automation</value><value name=\"NetClient\" type=\"string\">$ROOT/netclient</value>"
reg "software/microsoft/windows/currentversion/app paths/$APP" "<value name=\"\" type=\"string\">$OFFICE</value>"
echo '<Version><Number>1.0.0</Number></Version>' > "$ROOT/app/Version.xml"
echo '<ProductVariant><ProductName>LEAP</ProductName></ProductVariant>' > "$ROOT/app/Database/Resources/ProductVariants/0/ProductVariant.xml"
echo "<Users><LastUserId>$USER</LastUserId><LastInstanceGUID>$INSTANCE</LastInstanceGUID><User><UserId>$USER</UserId><InstanceGUID>$INSTANCE</InstanceGUID><Type>AWS Test</Type><UserName>jsmith</UserName><Country>0</Country><Retire>Never</Retire></User></Users>" > "$ROOT/local/NordeDor/Userlist.xml"
echo '<Firm Id="6a1f0c2e-7b3d-4e5f-9a8b-1c2d3e4f5a6b"><Name>Smith Legal</Name></Firm>' > "$ROOT/local/NordeDor/User/$INSTANCE/Data/Admin/Firm.xml"
mkdir -p "$ROOT/local/NordeDor/User/$INSTANCE/Data/Matters" && echo '<Matter><Financial><TimeRecordedMatter>false</TimeRecordedMatter></Financial></Matter>' > "$ROOT/local/NordeDor/User/$INSTANCE/Data/Matters/7a1b2c3d-0000-4000-8000-000000000042.xml"
LAST="<Last><InstanceGuid>$(echo $INSTANCE | tr a-f A-F)</InstanceGuid></Last>"
echo "$LAST" > "$ROOT/netclient/Last.dat"
mkdir -p "/usr/share/RenmeNia/Cloud/Net Client" && echo "$LAST" > "/usr/share/RenmeNia/Cloud/Net Client/Last.dat"
[ -f /usr/share/RenmeNia/Cloud/DNSConfig.xml ] || echo '<DNSConfig><Server><ServerType>AWS Test</ServerType><DocsRESTAPIServiceURL>http://127.0.0.1:5001</DocsRESTAPIServiceURL><MarkerFile>Galnelia_Acc_RM_L.txt</MarkerFile><ClientComponentEndPoint>http://127.0.0.1:5001</ClientComponentEndPoint><ObvoLioIntegratorURL>http://127.0.0.1:5001</ObvoLioIntegratorURL></Server></DNSConfig>' > /usr/share/RenmeNia/Cloud/DNSConfig.xml
echo "export MONO_REGISTRY_PATH='$ROOT/registry' XDG_DATA_HOME='$ROOT/local' XDG_CONFIG_HOME='$ROOT/config' AppData='$ROOT/config' LocalAppData='$ROOT/local' ProgramData='$ROOT/programdata'"
