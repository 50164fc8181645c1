#!/usr/bin/env bash
# Builds the program, creates its database and site settings, and serves the site at
# http://127.0.0.1:$PORT/prm/ (PORT defaults to 8080) through fastcgi-mono-server4 behind nginx.
set -e
cd "$(dirname "$0")"
PORT=${PORT:-8080}
for c in mono fastcgi-mono-server4 nginx sqlite3; do
  command -v $c >/dev/null || MISSING=1
done
if [ -n "$MISSING" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete mono-fastcgi-server4 nginx libmono-sqlite4.0-cil sqlite3 >/dev/null
fi
dotnet build seldenix.slnx -nologo -v q -clp:ErrorsOnly
SITE=$PWD/006_seldenixweb/src
DB=${PRM_DB:-$PWD/006_seldenixweb/prm.db}
[ -f "$DB" ] || cat 006_seldenixweb/sql/schema.sql 006_seldenixweb/sql/system.sql | sqlite3 "$DB"
mono stubs/install/bin/Debug/net48/install.exe 006_seldenixweb/promise.xml prm "$DB"
RUN=$(mktemp -d)
# Mono shadow-copies the bin assemblies of an application below the site root, so VB's CreateObject
# would not find the stand-ins beside them: the host's configuration turns that off.
cp -r /etc/mono "$RUN/"
sed -i 's|<system.web>|<system.web><hostingEnvironment shadowCopyBinAssemblies="false" />|' "$RUN/mono/4.5/web.config"
export PATH=$PWD/stubs/vbnc:$PATH MONO_IOMAP=all MONO_CFG_DIR=$RUN
ln -s "$SITE" "$RUN/prm"
cat > "$RUN/nginx.conf" <<CONF
worker_processes 1;
pid $RUN/nginx.pid;
error_log stderr;
events {}
http {
  access_log off;
  # As large a request as web.config's maxRequestLength (11264K), so that a file over the upload pages'
  # own limit (10,240K) gets their message.
  client_max_body_size 11m;
  client_body_temp_path $RUN;
  fastcgi_temp_path $RUN;
  server {
    listen 127.0.0.1:$PORT;
    root $RUN;
    location /prm/ {
      fastcgi_pass 127.0.0.1:$((PORT + 1));
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
    }
  }
}
CONF
fastcgi-mono-server4 /applications=/prm:"$SITE" /socket=tcp:127.0.0.1:$((PORT + 1)) &
FCGI=$!
trap 'kill $FCGI; nginx -c "$RUN/nginx.conf" -s stop 2>/dev/null; rm -rf "$RUN"' EXIT
nginx -c "$RUN/nginx.conf"
echo "Serving http://127.0.0.1:$PORT/prm/login.aspx"
wait $FCGI
