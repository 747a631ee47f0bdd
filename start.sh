#!/usr/bin/env bash
# Builds both parts, then starts the forecast service stand-in and serves, through
# fastcgi-mono-server4 behind nginx, the WebMeteo site on http://127.0.0.1:8080/WebForm1.aspx and
# the web part's example site on http://127.0.0.1:8081/. Stays in the foreground: Ctrl-C stops all.
set -e
cd "$(dirname "$0")"
root=$(pwd)
run=$root/.run
mkdir -p "$run"
for project in 001_WebMeteo/src/WebMeteo.vbproj 002_Meteo/src/Meteo.csproj stubs/WeatherService/WeatherService.csproj; do
	dotnet build "$project" -nologo -v q
done

trap 'trap - EXIT; kill $(jobs -p) 2>/dev/null; wait' EXIT
trap 'exit 0' INT TERM
dotnet stubs/WeatherService/bin/Debug/net10.0/WeatherService.dll 8091 &
fastcgi-mono-server4 /applications=/:"$root/001_WebMeteo/src" /socket=tcp:127.0.0.1:9080 > "$run/webmeteo.log" 2>&1 &
fastcgi-mono-server4 /applications=/:"$root/002_Meteo/site" /socket=tcp:127.0.0.1:9081 > "$run/meteo.log" 2>&1 &

server() { # http port, fastcgi port, site folder
	cat <<CONF
	server {
		listen 127.0.0.1:$1;
		root $root/$3;
		index Default.aspx;
		location / {
			fastcgi_pass 127.0.0.1:$2;
			include /etc/nginx/fastcgi_params;
			fastcgi_param PATH_INFO "";
			fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
		}
	}
CONF
}
cat > "$run/nginx.conf" <<CONF
daemon off;
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events {}
http {
	access_log off;
	client_body_temp_path $run/client_body;
	fastcgi_temp_path $run/fastcgi;
	proxy_temp_path $run/proxy;
	uwsgi_temp_path $run/uwsgi;
	scgi_temp_path $run/scgi;
$(server 8080 9080 001_WebMeteo/src)
$(server 8081 9081 002_Meteo/site)
}
CONF
nginx -p "$run" -c "$run/nginx.conf" &
echo "Serving http://127.0.0.1:8080/WebForm1.aspx and http://127.0.0.1:8081/ (Ctrl-C stops)"
wait
