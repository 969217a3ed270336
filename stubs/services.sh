#!/usr/bin/env bash
# Brings up, on this machine's loopback, what the parts need: MariaDB (data folder of its own, the
# schema loaded), the SQL Server stand-in, an FTP server (pyftpdlib) and the document-attachment
# service stand-in. "services.sh stop" ends them. Run `dotnet build all.slnx` first.
set -e
root=$(cd "$(dirname "$0")/.." && pwd)
run=/tmp/financialreport-services
if [ "$1" = stop ]; then
  for p in "$run"/*.pid; do [ -f "$p" ] && kill "$(cat "$p")" 2>/dev/null || true; done
  exit 0
fi
mkdir -p "$run" /tmp/financialreport/ftp/FTP
if [ ! -d "$run/db" ]; then
  mariadb-install-db --datadir="$run/db" --user=root --auth-root-authentication-method=normal >/dev/null
fi
mariadbd --datadir="$run/db" --user=root --socket="$run/mariadb.sock" --port=3307 --bind-address=127.0.0.1 \
  --pid-file="$run/mariadb.pid" --log-error="$run/mariadb.log" &
for i in $(seq 60); do [ -S "$run/mariadb.sock" ] && break; sleep 0.5; done
if ! mariadb -S "$run/mariadb.sock" -uroot -e 'USE FinancialReport' 2>/dev/null; then
  mariadb -S "$run/mariadb.sock" -uroot -e "CREATE DATABASE FinancialReport; CREATE USER fr@localhost IDENTIFIED BY 'frpw'; GRANT ALL ON FinancialReport.* TO fr@localhost;"
  mariadb -S "$run/mariadb.sock" -uroot FinancialReport < "$root/002_FinancialReport/sql/schema.sql"
fi
nohup dotnet "$root/stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll" 14330 "Server=$run/mariadb.sock;Protocol=Unix" > "$run/sqlserver.log" 2>&1 &
echo $! > "$run/sqlserver.pid"
nohup /usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p 2121 -u fr -P frpw -d /tmp/financialreport/ftp -w > "$run/ftp.log" 2>&1 &
echo $! > "$run/ftp.pid"
nohup mono "$root/stubs/DocAttachService/bin/Debug/net48/DocAttachService.exe" http://localhost:8733/DocAttach "$root/stubs/DocAttachService/config.txt" > "$run/docattach.log" 2>&1 &
echo $! > "$run/docattach.pid"
for port in 14330 2121 8733; do
  for i in $(seq 60); do (echo > /dev/tcp/127.0.0.1/$port) 2>/dev/null && break; sleep 0.5; done
done
