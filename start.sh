#!/usr/bin/env bash
# Builds the site and starts MariaDB (port 3307), fastcgi-mono-server4 and nginx on 127.0.0.1:8080.
# ./start.sh stop ends what it started.
set -e
top=$(cd "$(dirname "$0")" && pwd)
run=$top/.run
mkdir -p "$run"

stop() {
  for p in nginx fastcgi mariadb contactsdb webservices; do
    if [ -f "$run/$p.pid" ]; then kill "$(cat "$run/$p.pid")" 2>/dev/null || true; rm -f "$run/$p.pid"; fi
  done
  sleep 1
}
if [ "${1:-}" = stop ]; then stop; exit 0; fi
stop

dotnet build "$top/src/Sydavia.vbproj" -nologo -v q

# MariaDB on its own data folder; schema and seed are loaded the first time.
sql="mysql --socket=$run/mysql.sock -uroot"
if [ ! -d "$run/mysql" ]; then
  mariadb-install-db --datadir="$run/mysql" --user=root --auth-root-authentication-method=normal >/dev/null
  fresh=1
fi
mariadbd --datadir="$run/mysql" --socket="$run/mysql.sock" --port=3307 --bind-address=127.0.0.1 \
  --user=root --pid-file="$run/mariadb.pid" --sql-mode=STRICT_TRANS_TABLES,NO_ENGINE_SUBSTITUTION \
  --log-error="$run/mariadb.log" &
for i in $(seq 60); do $sql -e 'select 1' >/dev/null 2>&1 && break; sleep 0.5; done
if [ -n "${fresh:-}" ]; then
  $sql < "$top/db/schema.sql"
  $sql < "$top/db/seed.sql"
  $sql < "$top/stubs/ContactsDb/contacts.sql"
  $sql -e "CREATE USER IF NOT EXISTS 'sydavia'@'localhost' IDENTIFIED BY 'sydavia';
    CREATE USER IF NOT EXISTS 'sydavia'@'127.0.0.1' IDENTIFIED BY 'sydavia';
    CREATE USER IF NOT EXISTS 'sydavia'@'%' IDENTIFIED BY 'sydavia';
    GRANT ALL ON *.* TO 'sydavia'@'localhost'; GRANT ALL ON *.* TO 'sydavia'@'127.0.0.1';
    GRANT ALL ON *.* TO 'sydavia'@'%'; FLUSH PRIVILEGES;"
  # Files the site wrote for the rows of an earlier database would clash with the new rows' ids.
  (cd "$top/src" && find uploads/documents -type f ! -name acrobat-icon.png -delete && rm -rf uploads/news uploads/your_projects images/news images/your_projects exports/data)
fi

# Stand-in for the external SQL Server of the contacts (external_sydavia_db, 127.0.0.1:14330).
dotnet build "$top/stubs/ContactsDb/ContactsDb.vbproj" -nologo -v q
mono "$top/stubs/ContactsDb/bin/ContactsDb.exe" >"$run/contactsdb.log" 2>&1 &
echo $! > "$run/contactsdb.pid"

# Stand-ins for the outside web services (Google geocoding, postcodes.io, Facebook, the image
# service) on 127.0.0.1:8091-8095; Web.config points the site there.
dotnet build "$top/stubs/WebServices/WebServices.vbproj" -nologo -v q
mono "$top/stubs/WebServices/bin/WebServices.exe" >"$run/webservices.log" 2>&1 &
echo $! > "$run/webservices.pid"

# The folders the code writes into.
for d in uploads/documents/pdf uploads/documents/preview_image uploads/news uploads/your_projects \
  uploads/finishes images/news images/your_projects images/range_units images/retailer_images \
  exports/data inbound_email_attachments web_tools/import_retailer_data; do mkdir -p "$top/src/$d"; done
mkdir -p /tmp/sydavia-mail

export MONO_IOMAP=all
fastcgi-mono-server4 /applications=/:"$top/src" /socket=tcp:127.0.0.1:9123 \
  /logfile="$run/fastcgi.log" >"$run/fastcgi.out" 2>&1 &
echo $! > "$run/fastcgi.pid"

sed "s#@ROOT@#$top/src#g; s#@RUN@#$run#g" "$top/nginx.conf" > "$run/nginx.conf"
nginx -c "$run/nginx.conf" -p "$run"

for i in $(seq 120); do
  case $(curl -s -o /dev/null -w '%{http_code}' http://127.0.0.1:8080/) in 000|502) sleep 1;; *) break;; esac
done
echo "Site: http://127.0.0.1:8080/"
