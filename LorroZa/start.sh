#!/bin/bash
# Starts the web application from a clean checkout: builds every part, starts PostgreSQL and the SQL Server
# stand-in, installs (or upgrades) the database VELDEMEX with PDDBX, and runs the site (LorroZa/src)
# under the virtual directory /lorroza on http://127.0.0.1:8080/lorroza/ in the xsp4 stand-in (stubs/WebHost)
# until Ctrl+C; then stops the database. PORT (8080) may be set.
set -e
cd "$(dirname "$0")/.."
root=$PWD
port=${PORT:-8080}

dotnet build LorroZa.sln

# The work directory and the file repository's root that the database's settings name (PDDBX's Data.sql).
mkdir -p /tmp/lorroza/files /tmp/lorroza/work

stubs/SqlServer/db.sh start
# The licence server stand-in (refuses everything) on the licensing settings' ServerURL (PDDBX's Data.sql).
mono stubs/LicenseServer/bin/Debug/net48/LicenseServer.exe http://127.0.0.1:8090/site/plugins/elixir/v1 &
licence=$!
# The SMTP server that the mail server setting names (PDDBX's Data.sql): Debian's python3-aiosmtpd on
# 127.0.0.1:2525, each message kept as a file in the Maildir /tmp/lorroza/mail (new/).
/usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:2525 -c aiosmtpd.handlers.Mailbox /tmp/lorroza/mail &
smtp=$!
trap 'kill $licence $smtp 2>/dev/null; stubs/SqlServer/db.sh stop' EXIT

# PDDBX installs VELDEMEX when it is missing or empty, else upgrades it (the objects added since are installed).
# The tool loads its mapping assemblies from the current directory: it runs in its own folder.
(cd LorroZaToolsPDDBX/src/bin/Debug/net48 && MONO_IOMAP=all mono LorroZaToolsPDDBX.exe /q \
  /sv:127.0.0.1,1433 /un:sa /pw:sa /db:VELDEMEX /log:/tmp/lorroza/logs/pddbx.txt)

PATH=$root/stubs/vbnc:$PATH MONO_PATH=$root/stubs/WebHost/bin/Debug/net48 MONO_IOMAP=all \
  mono stubs/WebHost/bin/Debug/net48/WebHost.exe --address 127.0.0.1 --port "$port" --root LorroZa/src \
  --applications /lorroza:.
