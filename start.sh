#!/bin/sh
# Builds SendMailX and starts it with what it needs on this machine: an SMTP server on
# 127.0.0.1:25 that keeps each mail in ./Maildir, the SQL Server stand-in on 127.0.0.1:1433 with
# the schema on ./SendMailX.db, the Outlook and Excel stand-ins beside the exe, and where there
# is no display a virtual one with a window manager and a notification area for the tray icon.
set -e
cd "$(dirname "$0")"
if [ -z "$DISPLAY" ]; then
    exec xvfb-run -a -s "-screen 0 1280x1024x24" sh -c 'openbox & trayer --edge bottom --align right --widthtype pixel --width 100 --height 24 & sleep 1; exec ./start.sh "$@"' start.sh "$@"
fi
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
MONO_IOMAP=all mono SendMailX.exe "$@"
