#!/usr/bin/env bash
# The WebDAV server that the program backs up to: Debian's Apache httpd (apache2) with
# mod_dav, mod_dav_fs and Basic auth, on 127.0.0.1 only. The script writes its own config,
# password file, logs and pid under .hosts/webdav/ in the work tree and changes nothing else.
#   bash scripts/webdav-host.sh start|stop|status
# URL http://127.0.0.1:18080/ (port: $APPFILESYNC_DAV_PORT), user davuser, password davpass;
# the served folder is .hosts/webdav/data.
set -euo pipefail
root="$(cd "$(dirname "$0")/.." && pwd)"
port="${APPFILESYNC_DAV_PORT:-18080}"
dir="$root/.hosts/webdav"
conf="$dir/httpd.conf"
pidfile="$dir/httpd.pid"
mods=/usr/lib/apache2/modules

running() { [ -f "$pidfile" ] && kill -0 "$(cat "$pidfile")" 2>/dev/null; }

start() {
  if running; then echo "WebDAV host already running: http://127.0.0.1:$port/"; return 0; fi
  mkdir -p "$dir/run"
  # What the server's children open (data, lock database, password file) lives in $store.
  # As root the children run as www-data; if www-data can't reach the work tree, $store is a
  # folder in /tmp and .hosts/webdav/data links to its data folder.
  store="$dir" userlines=""
  if [ "$(id -u)" = 0 ]; then
    userlines=$'User www-data\nGroup www-data'
    if ! runuser -u www-data -- test -x "$dir"; then
      store="/tmp/appfilesync-webdav-$(printf %s "$root" | cksum | cut -d' ' -f1)"
    fi
  fi
  mkdir -p "$store/data" "$store/lock"
  [ "$store" = "$dir" ] || ln -sfn "$store/data" "$dir/data"
  htpasswd -bc "$store/htpasswd" davuser davpass 2>/dev/null
  [ "$(id -u)" = 0 ] && chown -R www-data:www-data "$store/data" "$store/lock" "$store/htpasswd"
  cat > "$conf" <<CONF
ServerRoot "$dir"
ServerName 127.0.0.1
Listen 127.0.0.1:$port
PidFile "$pidfile"
DefaultRuntimeDir "$dir/run"
ErrorLog "$dir/error.log"
LogLevel warn
$userlines
LoadModule mpm_event_module $mods/mod_mpm_event.so
LoadModule authn_core_module $mods/mod_authn_core.so
LoadModule authn_file_module $mods/mod_authn_file.so
LoadModule authz_core_module $mods/mod_authz_core.so
LoadModule authz_user_module $mods/mod_authz_user.so
LoadModule auth_basic_module $mods/mod_auth_basic.so
LoadModule mime_module $mods/mod_mime.so
LoadModule dav_module $mods/mod_dav.so
LoadModule dav_fs_module $mods/mod_dav_fs.so
TypesConfig /etc/mime.types
DocumentRoot "$store/data"
DAVLockDB "$store/lock/DAVLock"
<Directory "$store/data">
  Dav On
  AuthType Basic
  AuthName "WebDAV"
  AuthUserFile "$store/htpasswd"
  Require valid-user
</Directory>
CONF
  /usr/sbin/apache2 -f "$conf" -k start
  for _ in $(seq 50); do
    if running && curl -s -o /dev/null "http://127.0.0.1:$port/"; then
      echo "WebDAV host: http://127.0.0.1:$port/ (davuser/davpass), data in $dir/data"; return 0
    fi
    sleep 0.2
  done
  echo "WebDAV host did not start; see $dir/error.log" >&2; tail -5 "$dir/error.log" >&2 || true
  return 1
}

stop() {
  if running; then
    pid="$(cat "$pidfile")"; kill -TERM "$pid"
    for _ in $(seq 50); do kill -0 "$pid" 2>/dev/null || break; sleep 0.2; done
  fi
  rm -f "$pidfile"
}

case "${1:-}" in
  start) start ;;
  stop) stop ;;
  status) if running; then echo "running: http://127.0.0.1:$port/"; else echo stopped; exit 1; fi ;;
  *) echo "usage: $0 start|stop|status" >&2; exit 2 ;;
esac
