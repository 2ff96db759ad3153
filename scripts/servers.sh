#!/usr/bin/env bash
# Starts (start) or stops (stop) the servers the program and the tests use, all on loopback:
# MariaDB (web MySQL database and storage of the SQL Server stand-in) and the stand-ins in stubs/.
set -e
ROOT=$(cd "$(dirname "$0")/.." && pwd)
S=$ROOT/.servers
SOCK=$S/mysqld.sock
sql() { mariadb --socket="$SOCK" -uroot "$@"; }

start_mariadb() {
  mkdir -p "$S"
  sql -e 'SELECT 1' >/dev/null 2>&1 && return 0
  if [ ! -d "$S/data/mysql" ]; then
    mariadb-install-db --datadir="$S/data" --user=root --auth-root-authentication-method=socket --skip-test-db >"$S/install.log" 2>&1
  fi
  mariadbd --no-defaults --user=root --datadir="$S/data" --socket="$SOCK" --pid-file="$S/mysqld.pid" \
    --bind-address=127.0.0.1 --port=3306 --lower_case_table_names=1 --sql_mode=NO_ENGINE_SUBSTITUTION \
    --character-set-server=utf8mb4 --collation-server=utf8mb4_general_ci --log-error="$S/mysqld.err" &
  for i in $(seq 60); do sql -e 'SELECT 1' >/dev/null 2>&1 && return 0; sleep 1; done
  echo "MariaDB did not start" >&2; cat "$S/mysqld.err" >&2; return 1
}

stop_mariadb() {
  [ -f "$S/mysqld.pid" ] && kill "$(cat "$S/mysqld.pid")" 2>/dev/null || true
  for i in $(seq 30); do [ -f "$S/mysqld.pid" ] || break; sleep 1; done
}

# The SQL Server stand-in (stubs/SqlServer) on 127.0.0.1:1433, and a fresh CopyMaster loaded through it.
start_sqlserver() {
  up 1433 && return 0
  sql -e "CREATE USER IF NOT EXISTS 'cm_prog'@'%' IDENTIFIED BY 'CopyMaster1'; GRANT ALL ON *.* TO 'cm_prog'@'%';"
  local exe="dotnet $ROOT/stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll" admin="Server=$SOCK;Protocol=Unix;User ID=root"
  sql -e "DROP DATABASE IF EXISTS copymaster; DELETE FROM tsql_sys.procs WHERE db = 'copymaster'" 2>/dev/null || true
  # and the archive databases CreateArcBase made (copymaster_<period>)
  for db in $(sql -N -e "SELECT SCHEMA_NAME FROM information_schema.SCHEMATA WHERE SCHEMA_NAME LIKE 'copymaster\\_%'"); do sql -e "DROP DATABASE \`$db\`"; done
  $exe --admin "$admin" --load "$ROOT/003_TelraVex/db/CopyMaster.sql"
  $exe --admin "$admin" >"$S/sqlserver.log" 2>&1 & echo $! >"$S/sqlserver.pid"
  for i in $(seq 30); do up 1433 && return 0; sleep 1; done
  echo "SQL Server stand-in did not start" >&2; cat "$S/sqlserver.log" >&2; return 1
}

stop_pid() { [ -f "$S/$1.pid" ] && kill "$(cat "$S/$1.pid")" 2>/dev/null || true; rm -f "$S/$1.pid"; }
up() { (echo >/dev/tcp/127.0.0.1/$1) 2>/dev/null; }

# The web MySQL database, fresh, with the program's web login.
start_webdb() {
  sql -e "DROP DATABASE IF EXISTS copier_cm; CREATE USER IF NOT EXISTS 'cm_sync2'@'%' IDENTIFIED BY 'WebSync1'; GRANT ALL ON *.* TO 'cm_sync2'@'%';"
  sql <"$ROOT/003_TelraVex/db/copier_cm.sql"
  # the stores of the vendor and the mail service stand-ins
  sql -e "DROP DATABASE IF EXISTS dpvendor; DROP DATABASE IF EXISTS mailservice;"
  sql <"$ROOT/stubs/Web/vendor.sql"
  # the vendor's MySQL (dp.vendor.example) as the sample INI names it: login dp, database dpshop
  sql -e "CREATE DATABASE IF NOT EXISTS dpshop; CREATE USER IF NOT EXISTS 'dp'@'%' IDENTIFIED BY 'DpVendor1'; GRANT ALL ON dpshop.* TO 'dp'@'%';"
  [ -f "$ROOT/stubs/Web/mail.sql" ] && sql <"$ROOT/stubs/Web/mail.sql"
}

# The web stand-in (stubs/Web) on 127.0.0.1:80 and :443, over a fresh file store in .servers/files.
start_web() {
  up 443 && return 0
  rm -rf "$S/files"
  dotnet "$ROOT/stubs/Web/bin/Debug/net10.0/Web.dll" --files "$S/files" --cert /var/lib/telravex-standin/tls/server.crt --key /var/lib/telravex-standin/tls/server.key \
    --mariadb "Server=$SOCK;Protocol=Unix;User ID=root" >"$S/web.log" 2>&1 & echo $! >"$S/web.pid"
  for i in $(seq 30); do up 443 && return 0; sleep 1; done
  echo "Web stand-in did not start" >&2; cat "$S/web.log" >&2; return 1
}

# SMTP on 127.0.0.1:2525 (Debian's python3-aiosmtpd), keeping every message in the maildir .servers/mail.
start_smtp() {
  up 2525 && return 0
  rm -rf "$S/mail"
  mkdir -p "$S/mail/tmp" "$S/mail/new" "$S/mail/cur"
  /usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:2525 -c aiosmtpd.handlers.Mailbox "$S/mail" >"$S/smtp.log" 2>&1 & echo $! >"$S/smtp.pid"
  for i in $(seq 30); do up 2525 && return 0; sleep 1; done
  echo "SMTP server did not start" >&2; cat "$S/smtp.log" >&2; return 1
}

case "$1" in
  start) start_mariadb; start_webdb; start_sqlserver; start_web; start_smtp ;;
  stop) stop_pid smtp; stop_pid web; stop_pid sqlserver; stop_mariadb ;;
  *) echo "usage: $0 start|stop" >&2; exit 2 ;;
esac
