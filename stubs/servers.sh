#!/usr/bin/env bash
# Starts what the service and its tests need on this machine, each once (running it again is safe):
# - MariaDB (Debian's mariadb-server) with the database and user of src/app.config's ConnStr and
#   the project's schema, src/schema.sql;
# - the SQL Server stand-in, stubs/SqlServer, on loopback port 1433, handing statements to MariaDB;
# - the mail server, Debian's python3-aiosmtpd, on port 25, delivering into .run/maildir and taking
#   lines of any length (its line_length_limit, which its command line can't set, is raised first);
# - the offer service and PDF service stand-ins, stubs/WebServices, on the offer service's port.
# Installs the Debian packages first where they are missing. Logs and pids go to .run/.
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
run=$root/.run
mkdir -p "$run" "$root/.eventlog"

packages="mono-complete mono-4.0-service mariadb-server python3-aiosmtpd"
if ! dpkg -s $packages > /dev/null 2>&1; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y $packages
fi

setting() { sed -n "s:.*<setting name=\"$1\".*<value>\(.*\)</value>.*:\1:p" "$root/src/app.config"; }
IFS=, read -r server database user password <<< "$(setting ConnStr)"
offerport=$(setting AppraisalMessenger_OfferManager_OfferManager | sed -n 's#.*://[^:/]*:\([0-9]*\).*#\1#p')

mysqladmin ping --silent 2> /dev/null || service mariadb start
mysql -e "CREATE DATABASE IF NOT EXISTS \`$database\`;
  CREATE USER IF NOT EXISTS '$user'@'localhost' IDENTIFIED BY '$password';
  GRANT ALL ON \`$database\`.* TO '$user'@'localhost';"
mysql "$database" < "$root/src/schema.sql"

dotnet build "$root/stubs/SqlServer" -nologo -v q
dotnet build "$root/stubs/WebServices" -nologo -v q

start() {
  local name=$1; shift
  if [ -f "$run/$name.pid" ] && kill -0 "$(cat "$run/$name.pid")" 2> /dev/null; then return; fi
  nohup "$@" > "$run/$name.log" 2>&1 &
  echo $! > "$run/$name.pid"
}
start sqlserver dotnet "$root/stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll" 1433
start webservices dotnet "$root/stubs/WebServices/bin/Debug/net10.0/WebServices.dll" "$offerport"
start smtp /usr/bin/python3 -c 'import sys, aiosmtpd.main, aiosmtpd.smtp
aiosmtpd.smtp.SMTP.line_length_limit = sys.maxsize
aiosmtpd.main.main()' -n -l 127.0.0.1:25 -c aiosmtpd.handlers.Mailbox "$run/maildir"

for port in 1433 "$offerport" 25; do
  for i in $(seq 60); do
    (echo > /dev/tcp/127.0.0.1/$port) 2> /dev/null && break
    [ "$i" = 60 ] && { echo "nothing answers on port $port; see $run/*.log" >&2; exit 1; }
    sleep 1
  done
done
echo "servers ready: MariaDB, SQL Server stand-in :1433, mail :25 into $run/maildir, offer and PDF stand-ins :$offerport"
