#!/usr/bin/env bash
# Starts the page on http://127.0.0.1:PORT/ : Mono's ASP.NET (mono-fastcgi-server4) behind nginx,
# both on 127.0.0.1, from a fresh site folder DIR with a new database (the schema plus the sample
# data of stubs/) and the sign-in stand-in.
#   ./site.sh PORT DIR [--foreground]   builds first unless NOBUILD=1; prints the pids of the two servers
set -eu
here=$(cd "$(dirname "$0")" && pwd)
port=${1:-8080}; dir=$(mkdir -p "${2:-$here/site}" && cd "${2:-$here/site}" && pwd)
[ "${NOBUILD:-0}" = 1 ] || { dotnet build -nologo -v q "$here/src/App.vbproj" >&2 && dotnet build -nologo -v q "$here/stubs/Stubs.vbproj" >&2; }
rm -rf "$dir"/*; mkdir -p "$dir/bin" "$dir/App_Data" "$dir/tmp"
cp "$here/src/EMR_Physiotherapy.aspx" "$here/src/Web.config" "$here/stubs/SignIn.aspx" "$dir/"
cp "$here/src/bin/App.dll" "$here/src/bin/Stubs.dll" "$dir/bin/"
cat "$here/src/App_Data/schema.sql" "$here/stubs/sample.sql" | sqlite3 "$dir/App_Data/physio.db"
fport=$((port + 1000))
cat > "$dir/nginx.conf" <<CONF
daemon off; master_process off; pid $dir/nginx.pid; error_log $dir/nginx-error.log;
events { worker_connections 64; }
http {
  include /etc/nginx/mime.types; access_log off;
  client_body_temp_path $dir/tmp; fastcgi_temp_path $dir/tmp; proxy_temp_path $dir/tmp; uwsgi_temp_path $dir/tmp; scgi_temp_path $dir/tmp;
  server {
    listen 127.0.0.1:$port;
    location /javascript/ { alias /usr/share/javascript/; }
    location / {
      fastcgi_split_path_info ^(.+?\.aspx)(/.*)\$;
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME $dir\$fastcgi_script_name;
      fastcgi_param PATH_INFO \$fastcgi_path_info;
      fastcgi_pass 127.0.0.1:$fport;
    }
  }
}
CONF
export MONO_IOMAP=all
fastcgi-mono-server4 /applications=/:"$dir" /socket=tcp:127.0.0.1:$fport /logfile="$dir/fastcgi.log" >"$dir/fastcgi.out" 2>&1 &
echo $! > "$dir/fastcgi.pid"
nginx -c "$dir/nginx.conf" -p "$dir" >"$dir/nginx.out" 2>&1 &
echo $! > "$dir/nginx-main.pid"
echo "$(cat "$dir/fastcgi.pid") $(cat "$dir/nginx-main.pid")"
if [ "${3:-}" = --foreground ]; then
  trap 'kill $(cat "$dir/fastcgi.pid") $(cat "$dir/nginx-main.pid") 2>/dev/null' EXIT INT TERM
  echo "Open http://127.0.0.1:$port/SignIn.aspx?UserCode=U001&HoCode=H01&DoCode=D001&ReturnUrl=%2FEMR_Physiotherapy.aspx%3FOPIP%3DOP%26pt_no%3DPT001%26DoCode%3DD001%26VisitNo%3DV001%26VisitDate%3D01%2F12%2F2026" >&2
  wait
fi
