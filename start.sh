#!/usr/bin/env bash
# Starts the namecheck site on 127.0.0.1:$NAMECHECK_PORT (default 8080): fastcgi-mono-server4 on
# the site behind nginx, and the outside-service stand-ins on $STUBS_PORT (default 8091).
# NAMECHECK_SITE names another copy of the site (default src). Stops everything on exit.
set -eu
root=$(cd "$(dirname "$0")" && pwd)
site=$(cd "${NAMECHECK_SITE:-$root/src}" && pwd)
port=${NAMECHECK_PORT:-8080}
stubs_port=${STUBS_PORT:-8091}
run=$(mktemp -d)
trap 'kill $(jobs -p) 2>/dev/null; rm -rf "$run"' EXIT
trap 'exit 0' INT TERM

[ -f "$site/bin/namecheck.dll" ] || dotnet build "$root/src/namecheck.vbproj" >&2
[ -f "$site/App_Data/lists.db" ] || cat "$site/App_Data/schema.sql" "$root/stubs/sample-lists.sql" | sqlite3 "$site/App_Data/lists.db"

# Mono knows time zones by their IANA names only: the Windows names that the reports use are
# links into the system's zones.
mkdir "$run/zoneinfo"
ln -s /usr/share/zoneinfo/* "$run/zoneinfo/"
while IFS== read -r id zone; do ln -s "/usr/share/zoneinfo/$zone" "$run/zoneinfo/$id"; done <<'ZONES'
Central Europe Standard Time=Europe/Budapest
E. Europe Standard Time=Europe/Chisinau
Singapore Standard Time=Asia/Singapore
China Standard Time=Asia/Shanghai
Eastern Standard Time=America/New_York
Pacific Standard Time=America/Los_Angeles
ZONES

cat > "$run/nginx.conf" <<CONF
daemon off;
pid $run/nginx.pid;
error_log $run/nginx.log;
events {}
http {
  access_log off;
  client_body_temp_path $run; fastcgi_temp_path $run; proxy_temp_path $run; uwsgi_temp_path $run; scgi_temp_path $run;
  large_client_header_buffers 4 64k;
  server {
    listen 127.0.0.1:$port;
    root $site;
    location / {
      fastcgi_pass 127.0.0.1:$((port + 1));
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
  }
}
CONF

dotnet run --project "$root/stubs/OutsideServices" -- "$stubs_port" "$root/stubs/OutsideServices/data.json" &
cd "$run"
TZDIR="$run/zoneinfo" fastcgi-mono-server4 /applications=/:"$site" /socket=tcp:127.0.0.1:$((port + 1)) >"$run/mono.log" 2>&1 &
nginx -c "$run/nginx.conf" -p "$run" &
url="http://127.0.0.1:$port/Namecheck.svc"
for _ in $(seq 120); do
  curl -sf "$url/IsServerUp" >/dev/null && break
  sleep 1
done
curl -sf "$url/IsServerUp" >/dev/null || { cat "$run/mono.log" >&2; exit 1; }
echo "$url"
wait
