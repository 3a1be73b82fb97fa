#!/usr/bin/env bash
# Starts the program: MariaDB with schema and seed, then the PWNET site under fastcgi-mono-server4 behind nginx,
# both on 127.0.0.1. The site is laid from the repo into $PWNET_ROOT/PWNET (ROOTPATH of web.config).
# Env: PWNET_PORT (8080), PWNET_ROOT (/srv/pwnet), PWNET_CONFIG (Release).
set -euo pipefail
cd "$(dirname "$0")/.."
PORT="${PWNET_PORT:-8080}"; ROOT="${PWNET_ROOT:-/srv/pwnet}"; CONFIG="${PWNET_CONFIG:-Release}"; SITE="$ROOT/PWNET"
export MONO_IOMAP=all DEBIAN_FRONTEND=noninteractive
need=""
for p in mono-complete mariadb-server unixodbc odbc-mariadb nginx-light mono-fastcgi-server4 fonts-dejavu-core curl libjs-dropzone libjs-jquery libjs-jquery-ui; do
  dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"
done
[ -z "$need" ] || { apt-get update -q && apt-get install -y -q $need; } >/tmp/pwnet-start-apt.log 2>&1 \
  || { echo "apt-get install$need failed:" >&2; tail -20 /tmp/pwnet-start-apt.log >&2; exit 1; }
bash scripts/db-start.sh
[ "${PWNET_NOBUILD:-}" = 1 ] || dotnet build PWNET.sln -c "$CONFIG" -nologo -v q -clp:ErrorsOnly

# the site folder: markup and web.config of 017, the other parts' markup under their own folders, every built dll in bin/
mkdir -p "$SITE/bin" "$SITE/Storage" "$ROOT/Archivio" "$SITE/Temp" "$SITE/Images" "$SITE/MessaggiIstantanei" "$ROOT/LOG"
(cd 017_PWNET/src && find . -type f ! -name '*.vb' ! -name '*.vbproj' ! -path './bin/*' ! -path './obj/*' -exec cp --parents {} "$SITE/" \;)
cp -pu 017_PWNET/src/bin/"$CONFIG"/*.dll "$SITE/bin/"
for part in 0*/src; do
  [ "$part" = 017_PWNET/src ] && continue
  for f in $(cd "$part" && find . -type f \( -name '*.aspx' -o -name '*.ascx' -o -name '*.svc' \) ! -path './bin/*' ! -path './obj/*'); do
    mkdir -p "$SITE/$(dirname "$f")"; cp "$part/$f" "$SITE/$f"
  done
  [ -d "$part/Applications" ] && cp -r "$part/Applications" "$SITE/"
  cp -pu "$part"/bin/"$CONFIG"/*.dll "$SITE/bin/" 2>/dev/null || true
done
cp -pu stubs/*/bin/"$CONFIG"/*.dll "$SITE/bin/" 2>/dev/null || true
# 009's upload page links Script/dropzone.js and Style/dropzone.css: Debian's libjs-dropzone; Style is the style folder
mkdir -p "$SITE/Script"; [ -L "$SITE/Style" ] || rm -rf "$SITE/Style"; ln -sfn style "$SITE/Style"
cp /usr/share/nodejs/dropzone/dist/dropzone.js "$SITE/Script/"; cp /usr/share/nodejs/dropzone/dist/dropzone.css "$SITE/style/"
# the pages' jQuery alias j, with jQuery UI for page 9's sortable board: Debian's libjs-jquery and libjs-jquery-ui in one file, as the
# pages link Script/*.js in the folder's own order; $ stays pwnet.js's, and ui.item.context (gone in jQuery 3) is the item's element
{ cat /usr/share/javascript/jquery/jquery.js /usr/share/javascript/jquery-ui/jquery-ui.js
  echo "var j = jQuery.noConflict(); Object.defineProperty(j.fn, 'context', { get: function () { return this[0]; } });"; } >"$SITE/Script/jquery.js"
# the code asks for pages in other cases than their files' (default.aspx, Fileviewer.aspx): links under those names
for name in $(grep -rhoP '[A-Za-z_]+\.as[pc]x\b' --include=*.vb 0*/src | sort -u); do
  for f in $(cd "$SITE" && find . -iname "$name" -type f); do
    [ -e "$SITE/$(dirname "$f")/$name" ] || ln -s "$(basename "$f")" "$SITE/$(dirname "$f")/$name"
  done
done

# fastcgi-mono-server4 serves the ASP.NET application; nginx passes every request to it
pkill -f "fastcgi-mono-server4.*$SITE" 2>/dev/null || true
nohup fastcgi-mono-server4 /applications=/:"$SITE" /socket=tcp:127.0.0.1:9000 /printlog=False >"$ROOT/LOG/fastcgi.log" 2>&1 &
# the logistics warehouse's order intake that eCommerce.svc posts to (TRASGO_URL of web.config): stubs/Trasgo's stand-in
pkill -f "Trasgo.exe $SITE/web.config" 2>/dev/null && sleep 1 || true
nohup mono stubs/Trasgo/bin/"$CONFIG"/Trasgo.exe "$SITE/web.config" >"$ROOT/LOG/trasgo.log" 2>&1 &
# Mono's WCF host dies on a POST/PUT/DELETE with no body unless its content type is a raw one; it answers no PATCH,
# which goes to it as a POST carrying the verb in X-HTTP-Method-Override (004's UriRoute selector reads it)
sed 's/\$content_type/$pwnet_ct/; s/\$request_method/$pwnet_method/' /etc/nginx/fastcgi_params >/etc/nginx/pwnet_fastcgi_params
cat >/etc/nginx/sites-enabled/pwnet <<EOF
map "\$request_method:\$content_length" \$pwnet_ct { "~^(POST|PUT|DELETE|PATCH):0?\$" application/octet-stream; default \$content_type; }
map \$request_method \$pwnet_method { PATCH POST; default \$request_method; }
map \$request_method \$pwnet_override { PATCH PATCH; default ""; }
server {
  listen 127.0.0.1:$PORT;
  root $SITE;
  location / {
    index HomePage.aspx;
    fastcgi_pass 127.0.0.1:9000;
    include /etc/nginx/pwnet_fastcgi_params;
    fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    fastcgi_param PATH_INFO "";
    fastcgi_index HomePage.aspx;
  }
  # a service's URI ending in / (complaints/?query=) goes to the service as it is, not to an index page
  location ~ \.svc/ {
    fastcgi_pass 127.0.0.1:9000;
    include /etc/nginx/pwnet_fastcgi_params;
    fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    fastcgi_param PATH_INFO "";
    fastcgi_param HTTP_X_HTTP_METHOD_OVERRIDE \$pwnet_override if_not_empty;
  }
}
EOF
rm -f /etc/nginx/sites-enabled/default
if pgrep -x nginx >/dev/null; then nginx -s reload; else nginx; fi 2>>"$ROOT/LOG/nginx.log"
up() { [ "$(curl -s -o /dev/null -w '%{http_code}' "http://127.0.0.1:$PORT/HomePage.aspx")" = 200 ]; }
for i in $(seq 1 60); do up && break; sleep 2; done
up || { echo "PWNET did not answer; see $ROOT/LOG/fastcgi.log" >&2; exit 1; }
echo "PWNET up: http://127.0.0.1:$PORT/HomePage.aspx"
