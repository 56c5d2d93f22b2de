# Sourced by test.sh and ejemplo.sh: installs what is missing (Mono from Debian's packages, PostgreSQL),
# starts PostgreSQL and the SQL Server stand-in (stubs/SqlServerStandIn) on 127.0.0.1:14330, and stops the
# stand-in when the calling script ends.
set -e
cd "$(dirname "${BASH_SOURCE[0]}")/.."
if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null || ! command -v pg_ctlcluster >/dev/null; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y mono-devel libmono-system-data4.0-cil \
    libmono-system-management4.0-cil libmono-system-windows-forms4.0-cil xvfb postgresql
fi
read -r version cluster port _ _ datadir _ < <(pg_lsclusters -h | head -1)
if ! pg_isready -q -p "$port"; then
  # A machine that stopped without shutting PostgreSQL down leaves its pid file and its socket's lock file, whose number
  # may now be another process's.
  rm -f "$datadir/postmaster.pid" "/var/run/postgresql/.s.PGSQL.$port" "/var/run/postgresql/.s.PGSQL.$port.lock"
  pg_ctlcluster "$version" "$cluster" start
fi
runuser -u postgres -- psql -p "$port" -tAc "SELECT 1 FROM pg_roles WHERE rolname = 'sentcierre'" | grep -q 1 ||
  runuser -u postgres -- psql -p "$port" -c "CREATE ROLE sentcierre LOGIN CREATEDB PASSWORD 'sentcierre'"
dotnet build stubs/SqlServerStandIn -nologo -v q
pkill -f SqlServerStandIn.dll || true
dotnet stubs/SqlServerStandIn/bin/Debug/net10.0/SqlServerStandIn.dll 14330 src/Esquema.sql \
  "Host=127.0.0.1;Port=$port;Username=sentcierre;Password=sentcierre;Database=postgres" > /tmp/sqlserver-standin.log 2>&1 &
standin=$!
trap 'kill $standin 2>/dev/null || true' EXIT
for _ in $(seq 60); do
  grep -q listening /tmp/sqlserver-standin.log && break
  kill -0 $standin 2>/dev/null || { cat /tmp/sqlserver-standin.log; exit 1; }
  sleep 1
done
