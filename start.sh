#!/bin/bash
# Starts the order server stand-in (stubs/OrderServer) on 127.0.0.1:10200 and DigiWaiterPDA
# against it, on the X display of $DISPLAY. The program's folder is src/bin/Debug/net48; its
# settings.xml is made there, pointing HostName at localhost, when it does not exist yet.
# Each line typed here is broadcast to the waiters (BROAD); Ctrl-D sends QUIT and stops the server.
cd "$(dirname "$0")"
app=src/bin/Debug/net48
[ -f $app/settings.xml ] || echo '<Settings><Setting key="HostName" value="localhost" /></Settings>' > $app/settings.xml
(cd $app && MONO_IOMAP=all mono DigiWaiterPDA.exe) &
exec mono stubs/OrderServer/bin/Debug/net48/OrderServer.exe 10200
