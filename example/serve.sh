#!/usr/bin/env bash
# Serves an ASP.NET site on 127.0.0.1 with what it needs from stubs/: the SQL Server stand-in,
# fastcgi-mono-server4 (Debian's xsp4 does not start on Mono 6.8) and nginx in front of it.
#   bash example/serve.sh [SITE_DIR] [HTTP_PORT] [SQL_PORT]
# Defaults: this example, 8080, 14330 (the port its web.config names). It builds EldaFenWeb.dll
# into SITE_DIR/bin and the stand-in first (NO_BUILD=1 skips that); APPS gives the FastCGI
# applications (default /:SITE_DIR). Runs until stopped; Ctrl-C or SIGTERM stops all three.
set -eu
here=$(cd "$(dirname "$0")" && pwd)
top=$(dirname "$here")
site=$(cd "${1:-$here}" && pwd)
http=${2:-8080}
sql=${3:-14330}
fcgi=$((http + 1000))
apps=${APPS:-/:$site}

if [ "${NO_BUILD:-}" != 1 ]; then
  dotnet build -nologo -v q -clp:ErrorsOnly "$top/src/EldaFenWeb.vbproj" -o "$site/bin"
  dotnet build -nologo -v q -clp:ErrorsOnly "$top/stubs/SqlServer/SqlServerStandIn.vbproj"
fi

run=$(mktemp -d)
mkdir -p "$run/tmp"
# nginx workers run as an unprivileged user when started by root: they buffer request bodies here.
chmod 755 "$run" && chmod 777 "$run/tmp"
trap 'kill $(jobs -p) 2>/dev/null || true; wait || true; rm -rf "$run"' EXIT
trap 'exit 0' INT TERM

mono "$top/stubs/SqlServer/bin/Debug/net48/SqlServerStandIn.exe" "$sql" > "$run/sql.log" 2>&1 &
fastcgi-mono-server4 --socket="tcp:127.0.0.1:$fcgi" --applications="$apps" > "$run/fastcgi.log" 2>&1 &
cat > "$run/nginx.conf" <<CONF
daemon off;
worker_processes 1;
pid $run/nginx.pid;
error_log $run/error.log;
events { worker_connections 64; }
http {
  access_log off;
  client_body_temp_path $run/tmp;
  fastcgi_temp_path $run/tmp;
  proxy_temp_path $run/tmp;
  uwsgi_temp_path $run/tmp;
  scgi_temp_path $run/tmp;
  server {
    listen 127.0.0.1:$http;
    root $site;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:$fcgi;
    }
  }
}
CONF
nginx -e "$run/error.log" -c "$run/nginx.conf" -p "$run" &
echo "Serving $site at http://127.0.0.1:$http/Default.aspx"
wait
