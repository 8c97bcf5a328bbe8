#!/usr/bin/env bash
# STAND-IN services for the programs' outside servers, all on this machine (run as root):
# - the MySQL servers (live results, local ones) -> MariaDB on 127.0.0.1:3306, data under .run/mariadb,
#   with TLS (self-signed), lower_case_table_names=1, no strict mode, LOCAL INFILE allowed;
#   accounts take exactly the user names and passwords that the code writes;
# - the FTP servers -> pyftpdlib on 127.0.0.1:21 serving .run/ftp to the code's FTP user;
# - the host names of the code's connection strings and FTP URLs -> 127.0.0.1 in /etc/hosts.
# Idempotent: a service that already answers is left running.
set -eu
here=$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)
top=$(dirname "$here")
run="$top/.run"
mkdir -p "$run"

hosts="downloads.example live-server.example db-server.example db.example db.results.example dbserver.example
remote-db.example results-db.example results-host.example results-server.example results.example"
for h in $hosts; do
  grep -qE "^127\.0\.0\.1\s+$h\s*$" /etc/hosts || echo "127.0.0.1 $h" >> /etc/hosts
done

# ---- MariaDB ----
db="$run/mariadb"
sock="$db/mysqld.sock"
sql() { mariadb --protocol=socket -S "$sock" -uroot "$@"; }
if ! sql -e 'select 1' >/dev/null 2>&1; then
  if [ ! -d "$db/data/mysql" ]; then
    mkdir -p "$db/data"
    mariadb-install-db --user=root --datadir="$db/data" --auth-root-authentication-method=socket >"$db/install.log" 2>&1
    openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=live-results stand-in" \
      -keyout "$db/key.pem" -out "$db/cert.pem" >/dev/null 2>&1
  fi
  mariadbd --no-defaults --user=root --datadir="$db/data" --socket="$sock" --pid-file="$db/mysqld.pid" \
    --bind-address=127.0.0.1 --port=3306 --lower-case-table-names=1 --sql-mode=NO_ENGINE_SUBSTITUTION \
    --local-infile=1 --ssl-cert="$db/cert.pem" --ssl-key="$db/key.pem" --log-error="$db/error.log" &
  for _ in $(seq 60); do sql -e 'select 1' >/dev/null 2>&1 && break; sleep 0.5; done
  sql -e 'select 1' >/dev/null
fi
# Every password the code's root connection strings carry, and none (DownloadMySQL on localhost).
auth="mysql_native_password USING PASSWORD('')"
for p in 'YOUR_DB_PASSWORD' '<PASSWORD>' 'YOUR_PASSWORD' '<DB_PASSWORD>' 'DB_PASSWORD' '<password>'; do
  auth="$auth OR mysql_native_password USING PASSWORD('$p')"
done
sql <<SQL
DELETE FROM mysql.global_priv WHERE User = '';
FLUSH PRIVILEGES;
ALTER USER 'root'@'localhost' IDENTIFIED VIA $auth OR unix_socket;
CREATE USER IF NOT EXISTS 'root'@'127.0.0.1';
ALTER USER 'root'@'127.0.0.1' IDENTIFIED VIA $auth;
GRANT ALL PRIVILEGES ON *.* TO 'root'@'127.0.0.1' WITH GRANT OPTION;
SQL
for f in "$here"/mysql/*.sql; do
  [ -e "$f" ] && sql < "$f"
done

# ---- FTP ----
ftp="$run/ftp"
dir="$ftp/FennotroLocale/PGM di Servizio (DA INSTALLARE SOTTO SUPERVISIONE IXBELIX)"
if [ ! -f "$dir/mysql-8.0.28-winx64.zip" ]; then
  mkdir -p "$dir" "$ftp/liveresults/odt" "$run/zip/mysql-8.0.28-winx64/bin"
  : > "$run/zip/mysql-8.0.28-winx64/bin/mysqld.exe"
  (cd "$run/zip" && zip -qr "$dir/mysql-8.0.28-winx64.zip" mysql-8.0.28-winx64)
fi
if ! (exec 3<>/dev/tcp/127.0.0.1/21) 2>/dev/null; then
  /usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p 21 -w -d "$ftp" -u administrator -P '<FTP_PASSWORD>' >"$run/ftp.log" 2>&1 &
  for _ in $(seq 40); do (exec 3<>/dev/tcp/127.0.0.1/21) 2>/dev/null && break; sleep 0.25; done
fi
echo "stand-in services up: MariaDB 127.0.0.1:3306, FTP 127.0.0.1:21"
