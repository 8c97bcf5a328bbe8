#!/usr/bin/env bash
# STAND-IN services for the programs' outside servers, all on this machine (run as root):
# - the MySQL servers (live results, local ones) -> MariaDB on port 3306 of the loopback addresses below, data under .run/mariadb,
#   with TLS (self-signed), lower_case_table_names=1, no strict mode, LOCAL INFILE allowed;
#   accounts take exactly the user names and passwords that the code writes;
# - the FTP servers -> pyftpdlib on 127.0.0.1:21 serving .run/ftp to the code's FTP user, with TLS on a
#   self-signed certificate for the FTP host names that Mono's trust store of this user takes;
# - the host names of the code's connection strings and FTP URLs -> loopback addresses in /etc/hosts.
# MySql.Data follows at most one authentication switch, so one MariaDB account takes at most two
# passwords: each host name gets its own loopback address (added to lo) and root account there, with the
# passwords the code sends to that name. results.example is sent three: mysqlproxy.py relays it to the
# account of 127.0.0.6.
# Idempotent: a service that already answers is left running.
set -eu
here=$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)
top=$(dirname "$here")
run="$top/.run"
mkdir -p "$run"

# name ("-": an account only), loopback address, the root passwords the code sends to it ("relay": mysqlproxy.py)
hosts="localhost 127.0.0.1 :<DB_PASSWORD>
downloads.example 127.0.0.1
live-server.example 127.0.0.1
db.results.example 127.0.0.2 <PASSWORD>
remote-db.example 127.0.0.3 YOUR_DB_PASSWORD
results-db.example 127.0.0.4 DB_PASSWORD:YOUR_DB_PASSWORD
db.example 127.0.0.5 YOUR_DB_PASSWORD:YOUR_PASSWORD
results.example 127.0.0.11 relay
- 127.0.0.6 <password>
results-server.example 127.0.0.7 YOUR_PASSWORD
results-host.example 127.0.0.8 <password>
db-server.example 127.0.0.9 <DB_PASSWORD>
dbserver.example 127.0.0.10 <DB_PASSWORD>"
addresses=""
while read -r name ip pw; do
  [ "$name" = localhost ] && continue
  ip addr show dev lo | grep -q " $ip/" || ip addr add "$ip/32" dev lo
  if [ "$name" != - ]; then
    hostsfile=$(grep -vE "\s$name\s*\$" /etc/hosts); printf '%s\n%s\n' "$hostsfile" "$ip $name" > /etc/hosts
  fi
  [ "$pw" = relay ] && continue
  case ",$addresses," in *",$ip,"*) ;; *) addresses="$addresses,$ip" ;; esac
done <<< "$hosts"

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
    --bind-address="${addresses#,}" --port=3306 --lower-case-table-names=1 --sql-mode=NO_ENGINE_SUBSTITUTION \
    --local-infile=1 --ssl-cert="$db/cert.pem" --ssl-key="$db/key.pem" --log-error="$db/error.log" &
  for _ in $(seq 60); do sql -e 'select 1' >/dev/null 2>&1 && break; sleep 0.5; done
  sql -e 'select 1' >/dev/null
fi
# One root account an address, with its passwords; root on localhost also by socket for this script.
{
  echo "DELETE FROM mysql.global_priv WHERE User = ''; FLUSH PRIVILEGES;"
  while read -r name ip pw; do
    [ -n "$pw" ] && [ "$pw" != relay ] || continue
    host=$ip; [ "$name" = localhost ] && host=localhost
    auth=""
    IFS=: read -ra list <<< "$pw"
    for p in "${list[@]}"; do auth="$auth${auth:+ OR }mysql_native_password USING PASSWORD('$p')"; done
    [ "$host" = localhost ] && auth="$auth OR unix_socket"
    echo "CREATE USER IF NOT EXISTS 'root'@'$host'; ALTER USER 'root'@'$host' IDENTIFIED VIA $auth;"
    echo "GRANT ALL PRIVILEGES ON *.* TO 'root'@'$host' WITH GRANT OPTION;"
  done <<< "$hosts"
} | sql
for f in "$here"/mysql/*.sql; do
  [ -e "$f" ] && sql < "$f"
done
sql EP0001 < "$here/ep0001.sql"

# ---- the relay for results.example ----
read -r _ relayip _ <<< "$(grep ' relay$' <<< "$hosts")"
if ! (exec 3<>"/dev/tcp/$relayip/3306") 2>/dev/null; then
  /usr/bin/python3 "$here/mysqlproxy.py" "$relayip" 127.0.0.6 "$db/cert.pem" "$db/key.pem" >"$run/mysqlproxy.log" 2>&1 &
  for _ in $(seq 40); do (exec 3<>"/dev/tcp/$relayip/3306") 2>/dev/null && break; sleep 0.25; done
fi

# ---- FTP ----
ftp="$run/ftp"
dir="$ftp/FennotroLocale/PGM di Servizio (DA INSTALLARE SOTTO SUPERVISIONE IXBELIX)"
if [ ! -f "$dir/mysql-8.0.28-winx64.zip" ]; then
  mkdir -p "$dir" "$ftp/liveresults/odt" "$run/zip/mysql-8.0.28-winx64/bin"
  : > "$run/zip/mysql-8.0.28-winx64/bin/mysqld.exe"
  (cd "$run/zip" && zip -qr "$dir/mysql-8.0.28-winx64.zip" mysql-8.0.28-winx64)
fi
# Each certificate gets its own name: Mono picks a trusted root by name, and a copy of an older one left
# in its store would otherwise stand in for the new one.
if [ ! -f "$run/ftp-cert.pem" ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=FTP stand-in $(date +%s%N)" \
    -addext "subjectAltName=DNS:downloads.example,DNS:live-server.example" \
    -keyout "$run/ftp-key.pem" -out "$run/ftp-cert.pem" >/dev/null 2>&1
fi
cert-sync --user "$run/ftp-cert.pem" >/dev/null
if ! (exec 3<>/dev/tcp/127.0.0.1/21) 2>/dev/null; then
  /usr/bin/python3 "$here/ftpserver.py" 127.0.0.1 21 "$ftp" administrator '<FTP_PASSWORD>' "$run/ftp-cert.pem" "$run/ftp-key.pem" >"$run/ftp.log" 2>&1 &
  for _ in $(seq 40); do (exec 3<>/dev/tcp/127.0.0.1/21) 2>/dev/null && break; sleep 0.25; done
fi
echo "stand-in services up: MariaDB port 3306 on ${addresses#,}, FTP 127.0.0.1:21"
