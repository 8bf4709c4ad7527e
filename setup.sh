#!/usr/bin/env bash
# Brings a new Debian machine to what the library, its tests and its example need. Idempotent; run
# as root. The connection details match the defaults of tests/GalteZa.Tests and example/.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
DB_USER=${GALTEZA_DB_USER:-galteza}
DB_PASSWORD=${GALTEZA_DB_PASSWORD:-galteza}
DB_NAME=${GALTEZA_DB_NAME:-galteza}

export DEBIAN_FRONTEND=noninteractive
apt-get update
apt-get install -y mono-complete unixodbc odbc-postgresql odbc-mariadb postgresql mariadb-server xvfb

service postgresql start
service mariadb start
for i in $(seq 1 30); do
  pg_isready -q && mysqladmin ping --silent && break
  sleep 1
done

# PostgreSQL login and database
su postgres -c "psql -v ON_ERROR_STOP=1 -q" <<SQL
DO \$\$ BEGIN
  IF NOT EXISTS (SELECT 1 FROM pg_roles WHERE rolname = '$DB_USER') THEN
    CREATE ROLE $DB_USER LOGIN SUPERUSER PASSWORD '$DB_PASSWORD';
  END IF;
END \$\$;
SQL
su postgres -c "psql -tAc \"SELECT 1 FROM pg_database WHERE datname = '$DB_NAME'\"" | grep -q 1 \
  || su postgres -c "createdb -O $DB_USER $DB_NAME"

# MariaDB login and database
mysql -u root <<SQL
CREATE DATABASE IF NOT EXISTS $DB_NAME;
CREATE USER IF NOT EXISTS '$DB_USER'@'localhost' IDENTIFIED BY '$DB_PASSWORD';
CREATE USER IF NOT EXISTS '$DB_USER'@'127.0.0.1' IDENTIFIED BY '$DB_PASSWORD';
GRANT ALL PRIVILEGES ON *.* TO '$DB_USER'@'localhost' WITH GRANT OPTION;
GRANT ALL PRIVILEGES ON *.* TO '$DB_USER'@'127.0.0.1' WITH GRANT OPTION;
FLUSH PRIVILEGES;
SQL

# MariaDB's ODBC driver under the driver name the code uses by default
if ! odbcinst -q -d -n "MySQL ODBC 5.1 Driver" >/dev/null 2>&1; then
  printf '[MySQL ODBC 5.1 Driver]\nDescription=MariaDB Connector/ODBC\nDriver=libmaodbc.so\n' > /tmp/galteza-odbc.ini
  odbcinst -i -d -f /tmp/galteza-odbc.ini
fi

bash "$here/stubs/odbc-registry.sh"
