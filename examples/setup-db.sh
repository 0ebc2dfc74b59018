#!/usr/bin/env bash
# Sets up the sample database for the example host: PostgreSQL (installed with apt-get when
# missing), its cluster started, role saf (password safpass), database safdemo owned by saf, and
# the tables and rows of sample.sql (dropped and loaded again on every run). Idempotent; exits
# non-zero on any failure. Run as root (or as a user with sudo): bash examples/setup-db.sh
set -euo pipefail

here="$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)"
role=saf
password=safpass
database=safdemo

say() { echo "setup-db: $*"; }

as_postgres() {
    if [ "$(id -u)" = 0 ]; then runuser -u postgres -- "$@"; else sudo -u postgres "$@"; fi
}
as_root() {
    if [ "$(id -u)" = 0 ]; then "$@"; else sudo "$@"; fi
}

if ! command -v pg_lsclusters >/dev/null 2>&1 || ! command -v psql >/dev/null 2>&1; then
    say "installing PostgreSQL"
    as_root apt-get update
    as_root env DEBIAN_FRONTEND=noninteractive apt-get install -y postgresql
fi

# The first cluster listed, or a new one for the newest installed version.
cluster="$(pg_lsclusters -h | awk 'NR==1 {print $1 " " $2}')"
if [ -z "$cluster" ]; then
    version="$(ls /usr/lib/postgresql | sort -V | tail -n1)"
    say "creating cluster $version main"
    as_root pg_createcluster "$version" main
    cluster="$version main"
fi
read -r version name <<<"$cluster"
if ! pg_lsclusters -h | awk -v v="$version" -v n="$name" '$1==v && $2==n {print $4}' | grep -q online; then
    say "starting cluster $version $name"
    as_root pg_ctlcluster "$version" "$name" start
fi
port="$(pg_lsclusters -h | awk -v v="$version" -v n="$name" '$1==v && $2==n {print $3}')"
export PGPORT="$port"

for _ in $(seq 1 30); do
    pg_isready -q -h localhost -p "$port" && break
    sleep 1
done
pg_isready -h localhost -p "$port"

# Role and database, created when missing; the password is set again on every run.
as_postgres psql -v ON_ERROR_STOP=1 -qAt -d postgres <<SQL
SELECT 'creating role $role' WHERE NOT EXISTS (SELECT 1 FROM pg_roles WHERE rolname = '$role');
DO \$\$ BEGIN
    IF NOT EXISTS (SELECT 1 FROM pg_roles WHERE rolname = '$role') THEN
        CREATE ROLE $role LOGIN;
    END IF;
END \$\$;
ALTER ROLE $role LOGIN PASSWORD '$password';
SQL
if [ "$(as_postgres psql -qAt -d postgres -c "SELECT 1 FROM pg_database WHERE datname = '$database'")" != 1 ]; then
    say "creating database $database"
    as_postgres createdb -O "$role" "$database"
fi

# The tables are loaded by role saf over TCP with its password, as the example host logs on.
say "loading sample.sql into $database (port $port, pictures in $here)"
PGPASSWORD="$password" psql -v ON_ERROR_STOP=1 --single-transaction -q -h localhost -p "$port" -U "$role" -d "$database" \
    -v picdir="$here" -f "$here/sample.sql"
PGPASSWORD="$password" psql -qAt -h localhost -p "$port" -U "$role" -d "$database" -c \
    "SELECT 'rows: customers ' || (SELECT count(*) FROM customers) || ', orders ' || (SELECT count(*) FROM orders)
            || ', items ' || (SELECT count(*) FROM items) || ', saffile ' || (SELECT count(*) FROM saffile)"
say "done: server localhost:$port, database $database, user $role, password $password"
