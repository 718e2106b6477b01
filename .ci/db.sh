# Sourced by .ci/run and example/run.sh: starts MariaDB, creates the database "neg", its user and
# the schema, and exports NEG_CONEXION and MONO_IOMAP for the library.
if ! mysqladmin ping --silent >/dev/null 2>&1; then
  service mariadb start >/dev/null
fi
mysql -e "CREATE DATABASE IF NOT EXISTS neg; CREATE USER IF NOT EXISTS 'neg'@'localhost' IDENTIFIED BY 'neg';
  GRANT ALL ON neg.* TO 'neg'@'localhost';"
mysql neg < "$(dirname "${BASH_SOURCE[0]}")/../src/UpdateFTP.sql"
export NEG_CONEXION="Server=localhost;Database=neg;User ID=neg;Password=neg"
export MONO_IOMAP=all
