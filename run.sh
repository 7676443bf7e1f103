#!/usr/bin/env bash
# bash run.sh: installs what is missing, builds, creates the database from src/schema.sql if absent and
# serves src/services.aspx on 127.0.0.1:$PORT (default 8080). bash run.sh test: the same on a copy of src/
# with a fresh database and a free port, then runs the tests against it.
set -eu
cd "$(dirname "$0")"
PKGS="mono-fastcgi-server4 libmono-system-web4.0-cil libmono-sqlite4.0-cil nginx-light sqlite3 curl"
dpkg -s $PKGS >/dev/null 2>&1 || { apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $PKGS >/dev/null; }
dotnet build src/App.vbproj -v q -nologo
DB=$(sed -n 's/.*key="Database" value="\([^"]*\)".*/\1/p' src/web.config)
STUBS=$PWD/stubs

serve() { # app folder, port, run folder
  mkdir -p "$(dirname "$1/$DB")"
  [ -f "$1/$DB" ] || sqlite3 "$1/$DB" < src/schema.sql
  cat > "$3/nginx.conf" <<EOF
daemon off; pid $3/nginx.pid; error_log $3/nginx.log;
events {}
http { access_log off; server { listen 127.0.0.1:$2; root $1; location / {
  include /etc/nginx/fastcgi_params; fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
  fastcgi_param PATH_INFO ""; fastcgi_pass 127.0.0.1:$(($2 + 1)); } } }
EOF
  (cd "$1" && PATH="$STUBS:$PATH" exec fastcgi-mono-server4 /applications=/:. /socket=tcp:127.0.0.1:$(($2 + 1))) &
  nginx -c "$3/nginx.conf" &
}

if [ "${1:-}" != test ]; then
  serve "$PWD/src" "${PORT:-8080}" "$(mktemp -d)"
  wait
  exit
fi
T=$(mktemp -d)
trap 'kill $(jobs -p) 2>/dev/null; rm -rf "$T"' EXIT
cp -r src "$T/app" && rm -f "$T/app/$DB"
P=8800
while (echo >/dev/tcp/127.0.0.1/$P) 2>/dev/null || (echo >/dev/tcp/127.0.0.1/$((P + 1))) 2>/dev/null; do P=$((P + 2)); done
serve "$T/app" $P "$T"
export APP_URL=http://127.0.0.1:$P/services.aspx APP_DB=$T/app/$DB
curl -s --retry 60 --retry-delay 1 --retry-connrefused "$APP_URL" >/dev/null
dotnet test tests -nologo
