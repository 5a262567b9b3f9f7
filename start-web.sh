#!/usr/bin/env bash
# Builds the web application, lays the site out in ./site, gives the stand-in a fresh copy of the
# seed data in ./run/data and serves the site at http://localhost/esWeb/ (fastcgi-mono-server4
# behind nginx, both on 127.0.0.1 only). ./stop-web.sh stops it.
set -euo pipefail
cd "$(dirname "$0")"
root=$(pwd)
"$root/stop-web.sh" >/dev/null 2>&1 || true
dotnet build ESWeb/ESWeb.vbproj -nologo -v q
rm -rf site run/data run/www
mkdir -p site/bin run/data run/www
(cd ESWeb && find . \( -path ./bin -o -path ./obj \) -prune -o -type f \
  \( -name '*.aspx' -o -name '*.asax' -o -name web.config -o -path './images/*' \) -print |
  xargs cp --parents -t "$root/site")
cp ESWeb/bin/Debug/net48/ESWeb.dll ESWeb/bin/Debug/net48/ESStubs.dll site/bin/
cp stubs/data/*.xml run/data/
ln -s "$root/site" run/www/esWeb
cat > run/nginx.conf <<CONF
worker_processes 1;
pid $root/run/nginx.pid;
error_log $root/run/nginx-error.log;
events { worker_connections 64; }
http {
  access_log off;
  client_max_body_size 20m;
  client_body_buffer_size 20m;
  fastcgi_max_temp_file_size 0;
  client_body_temp_path $root/run;
  fastcgi_temp_path $root/run;
  server {
    listen 127.0.0.1:80;
    server_name localhost;
    charset utf-8;
    root $root/run/www;
    location = /esWeb { return 301 /esWeb/; }
    location = /esWeb/ { rewrite ^ /esWeb/login.aspx last; }
    location /esWeb/ {
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_pass 127.0.0.1:9000;
    }
  }
}
CONF
ES_DATA_DIR="$root/run/data" MONO_IOMAP=all setsid fastcgi-mono-server4 /applications=/esWeb:"$root/site" \
  /socket=tcp:127.0.0.1:9000 </dev/null >run/fastcgi.log 2>&1 &
echo $! > run/fastcgi.pid
nginx -c "$root/run/nginx.conf"
for i in $(seq 120); do
  if (exec 3<>/dev/tcp/127.0.0.1/80 && printf 'GET /esWeb/login.aspx HTTP/1.0\r\nHost: localhost\r\n\r\n' >&3 && head -1 <&3) 2>/dev/null | grep -q ' 200 '; then
    echo "site up: http://localhost/esWeb/"; exit 0
  fi
  sleep 1
done
echo "site did not answer; see run/fastcgi.log" >&2
exit 1
