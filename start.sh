#!/usr/bin/env bash
# Starts the example sites with the stand-ins they call: ./start.sh, and ./start.sh stop.
# Builds first unless told --no-build.
set -euo pipefail
cd "$(dirname "$0")"
run=$PWD/out/run
stop() {
    for pid in "$run"/*.pid; do [ -e "$pid" ] && kill "$(cat "$pid")" 2>/dev/null || true; rm -f "$pid"; done
}
if [ "${1:-}" = stop ]; then stop; exit 0; fi
[ "${1:-}" = --no-build ] || ./build.sh
mkdir -p "$run"
stop
export MONO_IOMAP=all
mono stubs/WeatherService/bin/Debug/net48/WeatherService.exe 8089 > "$run/weather-service.log" 2>&1 & echo $! > "$run/weather-service.pid"
mkdir -p "$run"/Maildir/{tmp,new,cur}
/usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:25 -c aiosmtpd.handlers.Mailbox "$run/Maildir" > "$run/smtp.log" 2>&1 & echo $! > "$run/smtp.pid"
# ASP.NET runs the bin assemblies from a shadow copy: the advapi32 stand-in is found through the library path.
LD_LIBRARY_PATH="$PWD/out/helpers/bin" fastcgi-mono-server4 /applications=/weather:"$PWD/out/weather",/portal:"$PWD/out/portal",/helpers:"$PWD/out/helpers" /socket=tcp:127.0.0.1:9000 > "$run/fastcgi.log" 2>&1 & echo $! > "$run/fastcgi.pid"
cat > "$run/nginx.conf" <<CONF
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events {}
http {
    access_log off;
    client_body_temp_path $run/body; fastcgi_temp_path $run/fastcgi; proxy_temp_path $run/proxy;
    uwsgi_temp_path $run/uwsgi; scgi_temp_path $run/scgi;
    include /etc/nginx/mime.types;
    server {
        listen 127.0.0.1:8080;
        root $PWD/out;
        location ~ \.(aspx|axd)$ {
            fastcgi_pass 127.0.0.1:9000;
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
        }
    }
}
CONF
nginx -c "$run/nginx.conf"
for i in $(seq 60); do curl -sf -o /dev/null http://127.0.0.1:8080/weather/Default.aspx && break; sleep 1; done
echo "The Weather and Search controls: http://127.0.0.1:8080/weather/Default.aspx"
echo "The DNN module in the stand-in portal: http://127.0.0.1:8080/portal/Default.aspx"
echo "The helper library's example: http://127.0.0.1:8080/helpers/Default.aspx (mail arrives in $run/Maildir)"
