#!/usr/bin/env bash
# Starts the program on this machine: builds it, starts the CRM replacement (stubs/CrmServer) on
# 127.0.0.1:18080 and opens the Outlook stand-in (stubs/OutlookHost) with the add-in on a mailbox.
#   bash start.sh [mailbox.xml] [host options: --version 12|14, --click ID, --wait N, --close]
# Everything a run writes stays in run/: the mailbox copy (run/mailbox.xml), the CRM data
# (run/crm, account alice / secret), the add-in's logs (run/appdata) and what the stand-in programs
# were asked to open (run/standins.log); the update check reads run/AutoUpdate.xml.
set -u
cd "$(dirname "$0")" || exit 1
for project in stubs/CrmServer/CrmServer.csproj stubs/OutlookHost/OutlookHost.csproj; do
  dotnet build "$project" -nologo -v q || exit 1
done
mkdir -p run/crm run/appdata
[ -f run/crm/accounts.txt ] || echo "alice:secret" > run/crm/accounts.txt
mailbox=run/mailbox.xml
if [ $# -gt 0 ] && [ "${1#--}" = "$1" ]; then cp "$1" "$mailbox"; shift; fi
[ -f "$mailbox" ] || cp stubs/Office/sample-store.xml "$mailbox"
# The daily update check reads this file (setting UpdateURL); a higher currentVersion offers a download.
[ -f run/AutoUpdate.xml ] || cat > run/AutoUpdate.xml <<'XML'
<update>
  <currentVersion>1.0.0</currentVersion>
  <downloadURL>https://127.0.0.1:18080/CRMtool%20Sync%20for%20Outlook.exe</downloadURL>
</update>
XML

export AppData="$PWD/run/appdata" MONO_IOMAP=all PATH="$PWD/stubs/bin:$PATH" CRM_STANDIN_LOG="$PWD/run/standins.log"
mono stubs/CrmServer/bin/Debug/net48/CrmServer.exe 18080 run/crm > run/crm.log 2>&1 &
server=$!
trap 'kill $server 2>/dev/null' EXIT
sleep 1
host=stubs/OutlookHost/bin/Debug/net48/OutlookHost.exe
if [ -n "${DISPLAY:-}" ]; then mono "$host" "$mailbox" "$@"; else xvfb-run -a mono "$host" "$mailbox" "$@"; fi
