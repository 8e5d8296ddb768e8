#!/bin/sh
# Builds SendMailX and starts it with what it needs on this machine: an SMTP server on
# 127.0.0.1:25 that keeps each mail in ./Maildir, the SQL Server stand-in on 127.0.0.1:1433 with
# the schema on ./SendMailX.db, the Outlook and Excel stand-ins beside the exe, and a virtual
# display where there is none.
set -e
cd "$(dirname "$0")"
dotnet build src/SendMailX.vbproj
dotnet build stubs/SqlServer/SqlServer.vbproj
dotnet build stubs/Office/Office.vbproj
cp stubs/Office/bin/Debug/net48/Office.dll src/bin/Debug/net48/
mkdir -p Maildir/tmp Maildir/new Maildir/cur
/usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:25 -c aiosmtpd.handlers.Mailbox Maildir &
smtp=$!
mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe 1433 SendMailX.db src/SendMailX.sql &
trap "kill $smtp $!" EXIT
cd src/bin/Debug/net48
export MONO_IOMAP=all
if [ -n "$DISPLAY" ]; then mono SendMailX.exe "$@"; else xvfb-run -a -s "-screen 0 1280x1024x24" mono SendMailX.exe "$@"; fi
