#!/bin/sh
# Serves the site in $1 (src/ by default) on 127.0.0.1:$PORT (8080 by default).
root=$(realpath "${1:-$(dirname "$0")/src}") run=$(mktemp -d)
cat >"$run/nginx.conf" <<END
pid $run/pid; error_log stderr; user root;
events {}
http { access_log off; client_body_temp_path $run; fastcgi_temp_path $run;
  server { listen 127.0.0.1:${PORT:-8080};
    location / { include /etc/nginx/fastcgi_params; fastcgi_param PATH_INFO ""; fastcgi_param SCRIPT_FILENAME $root\$fastcgi_script_name; fastcgi_pass unix:$run/sock; } } }
END
fastcgi-mono-server4 /applications=/:"$root" /socket=unix:"$run/sock" & m=$!
nginx -c "$run/nginx.conf" -g 'daemon off;' & n=$!
trap 'kill $m $n' INT TERM; wait
