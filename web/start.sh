#!/usr/bin/env bash
# Starts the web application (003 web service + 004 pages) on http://127.0.0.1:8090/:
#   web/start.sh        build it, lay out the site, registry settings and data folder, start
#                       fastcgi-mono-server4 (127.0.0.1:9090) and nginx (127.0.0.1:8090) in the background
#   web/start.sh stop   stop both
# Runtime folder: web/run (override WEB_RUN): site/ (markup, Web.config, bin/), registry/ (MONO_REGISTRY_PATH),
# data/ (MetaData.db3, MessageStore.db3, EdgeQueue.db3, made from web/schema when missing), home/, logs.
set -u
WEB=$(cd "$(dirname "$0")" && pwd)
ROOT=$(dirname "$WEB")
RUN=${WEB_RUN:-$WEB/run}
HTTP_PORT=8090 FCGI_PORT=9090

stop() {
  for p in nginx fastcgi; do
    if [ -f "$RUN/$p.pid" ]; then kill "$(cat "$RUN/$p.pid")" 2>/dev/null; rm -f "$RUN/$p.pid"; fi
  done
}
[ "${1:-}" = stop ] && { stop; exit 0; }
stop

for p in mono-complete mono-fastcgi-server4 nginx sqlite3; do
  dpkg -s "$p" >/dev/null 2>&1 || { apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "$p" >/dev/null; } || exit 1
done
dotnet build "$ROOT/004_part/src/App.vbproj" -nologo -v q -clp:ErrorsOnly || exit 1

# Site: markup, Web.config, blank placeholder images, bin/
mkdir -p "$RUN/site/bin" "$RUN/data" "$RUN/home" "$RUN/nginx"
cp "$ROOT/003_part/src/Email2DBws.asmx" "$ROOT"/004_part/src/*.aspx "$ROOT/004_part/src/404.gif" "$WEB/Web.config" "$RUN/site/"
cp -r "$ROOT/004_part/src/Images" "$RUN/site/"
cp "$ROOT"/004_part/src/bin/Debug/net48/*.dll "$RUN/site/bin/"

# Settings: Core's registry layout, then the web application's settings pointing at the data folder
rm -rf "$RUN/registry"
bash "$ROOT/001_Email2DBCoreEmail2DB/settings/make-registry.sh" "$RUN/registry" "$RUN/data/" || exit 1
sed "s|@DATADIR@|$RUN/data/|" "$WEB/settings/values.xml" >"$RUN/registry/LocalMachine/software/lorlaro/email2db/3/settings/values.xml"

# Data: databases missing from the data folder are made from the shipped schema
for db in MetaData MessageStore EdgeQueue; do
  [ -f "$RUN/data/$db.db3" ] || sqlite3 "$RUN/data/$db.db3" <"$WEB/schema/$db.sql" || exit 1
done

# The Email2DB server stand-in's test CA, when there is one, is trusted by the host (its HOME's Mono store)
export HOME=$RUN/home MONO_IOMAP=all MONO_REGISTRY_PATH=$RUN/registry
CA=${EMAIL2DB_SERVER_DIR:-/tmp/email2db-server}/data/cert/ca.pem
[ -f "$CA" ] && cert-sync --quiet --user "$CA" >/dev/null 2>&1

cd "$RUN"
nohup fastcgi-mono-server4 --applications=/:"$RUN/site" --socket=tcp:127.0.0.1:$FCGI_PORT >"$RUN/fastcgi.log" 2>&1 &
echo $! >"$RUN/fastcgi.pid"
cat >"$RUN/nginx/nginx.conf" <<CONF
daemon off;
pid $RUN/nginx/nginx.pid;
error_log $RUN/nginx/error.log;
events { worker_connections 64; }
http {
  access_log $RUN/nginx/access.log;
  client_body_temp_path $RUN/nginx/body; fastcgi_temp_path $RUN/nginx/fastcgi;
  proxy_temp_path $RUN/nginx/proxy; uwsgi_temp_path $RUN/nginx/uwsgi; scgi_temp_path $RUN/nginx/scgi;
  client_max_body_size 50m;
  server {
    listen 127.0.0.1:$HTTP_PORT;
    root $RUN/site;
    location / {
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
    }
  }
}
CONF
nohup nginx -c "$RUN/nginx/nginx.conf" >"$RUN/nginx.log" 2>&1 &
echo $! >"$RUN/nginx.pid"

for _ in $(seq 1 60); do
  if curl -s -o /dev/null -w '%{http_code}' --max-time 20 "http://127.0.0.1:$HTTP_PORT/Email2DBws.asmx" | grep -q 200; then
    echo "web application on http://127.0.0.1:$HTTP_PORT/ (data: $RUN/data)"; exit 0
  fi
  sleep 1
done
cat "$RUN/fastcgi.log" "$RUN/nginx/error.log" 2>/dev/null | tail -30; echo "web application did not start"; stop; exit 1
