#!/usr/bin/env bash
# Builds src/ and serves Service1.asmx at http://127.0.0.1:$PORT/ (8080 by default): nginx answers
# HTTP and passes each request over FastCGI to fastcgi-mono-server4, which runs src/ in Mono's ASP.NET.
# Needs: apt-get install -y mono-complete mono-fastcgi-server4 nginx-light
set -eu
root=$(cd "$(dirname "$0")" && pwd)
port=${PORT:-8080}
fastcgi_port=$((port + 1))
dotnet build "$root/src/VelriNor.vbproj" -nologo -v quiet
run=$(mktemp -d)
cat > "$run/nginx.conf" <<CONF
daemon off;
pid $run/nginx.pid;
events {}
http {
  access_log off;
  client_body_temp_path $run;
  fastcgi_temp_path $run;
  server {
    listen 127.0.0.1:$port;
    root $root/src;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_pass 127.0.0.1:$fastcgi_port;
    }
  }
}
CONF
fastcgi-mono-server4 /applications=/:"$root/src" /socket=tcp:127.0.0.1:$fastcgi_port &
fastcgi=$!
nginx -e stderr -p "$run" -c "$run/nginx.conf" &
web=$!
trap 'kill $fastcgi $web 2>/dev/null; wait; rm -rf "$run"' EXIT
trap 'exit 0' INT TERM
echo "VelriNor service: http://127.0.0.1:$port/Service1.asmx"
wait -n
