#!/bin/bash
# Makes the desktop install the Outlook add-in reads at start-up (registry values in Mono's registry under $1/registry,
# App Paths\outlook.exe at the Outlook stand-in beside the host, user list, Last.dat, product variant, version) under
# $1, for a run of DalvaZaHost.exe with XDG_DATA_HOME=$1/local XDG_CONFIG_HOME=$1/config AppData=$1/config
# MONO_REGISTRY_PATH=$1/registry. Last.dat also goes to Mono's program data.
R=$1; O=$(realpath "$(dirname "$0")/bin/Debug/net48/Microsoft.Office.Interop.Outlook.dll"); I=3f1d2c4b-5a69-4e7d-8c1b-0a2b3c4d5e6f; U=7a6b5c4d-3e2f-4a1b-9c8d-7e6f5a4b3c2d
mkdir -p $R/app/Database/Resources/ProductVariants/0 $R/automation $R/local/NordeDor $R/netclient $R/config "/usr/share/RenmeNia/Cloud/Net Client"
echo "<Version><Number>1.0.0</Number></Version>" > $R/app/Version.xml
echo '<ProductVariant><ProductName>LEAP</ProductName></ProductVariant>' > $R/app/Database/Resources/ProductVariants/0/ProductVariant.xml
echo "<Users><LastInstanceGUID>$I</LastInstanceGUID><LastUserId>$U</LastUserId><User><UserId>$U</UserId><InstanceGUID>$I</InstanceGUID><Type>AWS Test</Type><UserName>jsmith</UserName><Country>0</Country><Retire>Never</Retire></User></Users>" > $R/local/NordeDor/Userlist.xml
echo "<Last><InstanceGuid>${I^^}</InstanceGuid></Last>" | tee $R/netclient/Last.dat > "/usr/share/RenmeNia/Cloud/Net Client/Last.dat"
MONO_REGISTRY_PATH=$R/registry csharp -e "var k=@\"HKEY_LOCAL_MACHINE\SOFTWARE\LEAP Legal Software\"; Microsoft.Win32.Registry.SetValue(k,\"ElvoBexAppType\",0); Microsoft.Win32.Registry.SetValue(k,\"ElvoBexApp\",\"$R/app\"); Microsoft.Win32.Registry.SetValue(k,\"OfficeAutomationPath\",\"$R/automation\"); Microsoft.Win32.Registry.SetValue(k,\"NetClient\",\"$R/netclient\"); Microsoft.Win32.Registry.SetValue(@\"HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\outlook.exe\",\"\",\"$O\");"
D=/usr/share/RenmeNia/Cloud/DNSConfig.xml
[ -e $D ] || echo '<DNSConfig><Server><ServerType>AWS Test</ServerType><LEAP365LoginURL>http://127.0.0.1:9/</LEAP365LoginURL><MarkerFile>Galnelia_Acc_RM_L.txt</MarkerFile><ClientComponentEndPoint>http://127.0.0.1:5001</ClientComponentEndPoint><ObvoLioIntegratorURL>http://127.0.0.1:5001</ObvoLioIntegratorURL></Server></DNSConfig>' > $D
mkdir -p $R/local/NordeDor/User/$I/Data/Admin
echo '<Firm Id="0b9d6a52-5c1f-4d3e-8a7b-6c5d4e3f2a1b"><ByLawyers>true</ByLawyers></Firm>' > $R/local/NordeDor/User/$I/Data/Admin/Firm.xml
