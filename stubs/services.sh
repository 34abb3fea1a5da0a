#!/usr/bin/env bash
# Brings up local stand-ins for the services the mail module talks to, on 127.0.0.1 only:
# PostgreSQL, an IMAP server (dovecot), an SMTP sink (aiosmtpd), dovecot's submission server with
# STARTTLS (a certificate for "localhost" from a local test CA; it relays to the sink) and an OAuth
# token endpoint.
# Each one is started only when its port does not answer yet. Usage (as root):
#   eval "$(bash stubs/services.sh)"
# Stdout carries only `export NAME='value'` lines (also written to $OBRIVIA_STATE/services.env);
# progress goes to stderr, the services log into $OBRIVIA_STATE.
set -euo pipefail

ROOT=$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)
STUBS=$ROOT/stubs
OBRIVIA_STATE=${OBRIVIA_STATE:-/tmp/obrivia-mails}
PG_PORT=${PG_PORT:-55432} IMAP_PORT=${IMAP_PORT:-10143} SMTP_PORT=${SMTP_PORT:-10025} OAUTH_PORT=${OAUTH_PORT:-10080}
STARTTLS_PORT=${STARTTLS_PORT:-10587}
MAIL_HOST=127.0.0.1
MAIL_USER=${MAIL_USER:-demo@obrivia.test}
MAIL_PASSWORD=${MAIL_PASSWORD:-demo-password}
MAIL_OS_USER=${MAIL_OS_USER:-obmail}
OAUTH_CLIENT_ID=${OAUTH_CLIENT_ID:-obrivia-demo-client}
OAUTH_CLIENT_SECRET=${OAUTH_CLIENT_SECRET:-obrivia-demo-secret}
OAUTH_REFRESH_TOKEN=${OAUTH_REFRESH_TOKEN:-obrivia-demo-refresh-token}
OAUTH_URL=http://127.0.0.1:$OAUTH_PORT
# shellcheck disable=SC2034 # printed through EXPORTS
OBRIVIA_DB="Host=127.0.0.1;Port=$PG_PORT;Username=postgres;Database=obrivia"
OBRIVIA_DATA=$OBRIVIA_STATE/data
MAILHOME=$OBRIVIA_STATE/mail
MAILDIR=$MAILHOME/Maildir
DOVE=$OBRIVIA_STATE/dovecot
TLS=$OBRIVIA_STATE/tls
SSL_CERT_FILE=$TLS/ca-bundle.crt # the system's CAs and the test CA, for .NET's certificate checks
EXPORTS=(OBRIVIA_DB OBRIVIA_DATA MAIL_HOST IMAP_PORT SMTP_PORT STARTTLS_PORT MAIL_USER MAIL_PASSWORD MAILDIR
         OAUTH_URL OAUTH_CLIENT_ID OAUTH_CLIENT_SECRET OAUTH_REFRESH_TOKEN SSL_CERT_FILE)

log() { echo "services.sh: $*" >&2; }
die() { log "ERROR: $*"; exit 1; }
up() { (exec 9<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }
alive() { local st; [ -r "/proc/$1/stat" ] && read -r _ _ st _ <"/proc/$1/stat" && [ "$st" != Z ]; }
clear_stale_pid() { # a pid file left by a killed server (its process gone or a zombie) would block the start
  local pid
  pid=$(head -n 1 "$1" 2>/dev/null) || return 0
  [ -n "$pid" ] && alive "$pid" || { log "removing stale $1"; rm -f "$1"; }
}
wait_up() { # NAME PORT SECONDS LOGFILE
  local i
  for ((i = 0; i < $3 * 5; i++)); do up "$2" && return 0; sleep 0.2; done
  die "$1 did not answer on 127.0.0.1:$2 within $3 s (see $4)"
}

install_packages() {
  local p need=()
  for p in postgresql dovecot-imapd dovecot-submissiond python3-aiosmtpd passwd util-linux openssl ca-certificates; do
    [ "$(dpkg-query -W -f='${db:Status-Status}' "$p" 2>/dev/null)" = installed ] || need+=("$p")
  done
  if ((${#need[@]})); then
    log "installing ${need[*]}"
    apt-get update || die "apt-get update failed"
    DEBIAN_FRONTEND=noninteractive apt-get install -y "${need[@]}" || die "apt-get install ${need[*]} failed"
  fi
  command -v dotnet >/dev/null || die "the .NET SDK (dotnet) is not on PATH"
  id -u "$MAIL_OS_USER" >/dev/null 2>&1 ||
    useradd --system --user-group --no-create-home --home-dir /nonexistent --shell /usr/sbin/nologin "$MAIL_OS_USER"
}

start_postgres() {
  local bin pgdata=$OBRIVIA_STATE/pg run=$OBRIVIA_STATE/pg-run f
  bin=$(ls -d /usr/lib/postgresql/*/bin 2>/dev/null | sort -V | tail -n 1) || true
  [ -x "$bin/pg_ctl" ] || die "no PostgreSQL server binaries under /usr/lib/postgresql"
  if ! up "$PG_PORT"; then
    install -d -o postgres -g postgres -m 700 "$pgdata" "$run"
    clear_stale_pid "$pgdata/postmaster.pid"
    clear_stale_pid "$run/.s.PGSQL.$PG_PORT.lock" # PostgreSQL takes a zombie's pid there for a live server
    if [ ! -s "$pgdata/PG_VERSION" ]; then
      log "creating PostgreSQL cluster in $pgdata"
      runuser -u postgres -- "$bin/initdb" -D "$pgdata" -U postgres -A trust -E UTF8 --locale=C.UTF-8 \
        >"$OBRIVIA_STATE/pg-initdb.log" 2>&1 || die "initdb failed (see $OBRIVIA_STATE/pg-initdb.log)"
    fi
    log "starting PostgreSQL on port $PG_PORT"
    runuser -u postgres -- "$bin/pg_ctl" -D "$pgdata" -l "$run/postgres.log" -w -t 60 \
      -o "-c listen_addresses=127.0.0.1 -p $PG_PORT -k $run" start </dev/null >&2 ||
      die "PostgreSQL did not start (see $run/postgres.log)"
  fi
  wait_up PostgreSQL "$PG_PORT" 60 "$run/postgres.log"
  local psql=("$bin/psql" -X -q -h 127.0.0.1 -p "$PG_PORT" -U postgres -v ON_ERROR_STOP=1)
  if [ "$("${psql[@]}" -d postgres -tAc "SELECT 1 FROM pg_database WHERE datname = 'obrivia'")" != 1 ]; then
    "${psql[@]}" -d postgres -c "CREATE DATABASE obrivia" || die "cannot create database obrivia"
  fi
  for f in "$ROOT/src/schema.sql" "$STUBS/OBRIVIA/platform.sql" "$STUBS/demo.sql"; do
    [ -f "$f" ] || continue
    log "loading ${f#"$ROOT"/}"
    PGOPTIONS="-c client_min_messages=warning" "${psql[@]}" -d obrivia -f "$f" \
      -v mail_user="$MAIL_USER" -v mail_password="$MAIL_PASSWORD" -v mail_host="$MAIL_HOST" \
      -v imap_port="$IMAP_PORT" -v smtp_port="$SMTP_PORT" -v oauth_url="$OAUTH_URL" \
      -v oauth_client_id="$OAUTH_CLIENT_ID" -v oauth_client_secret="$OAUTH_CLIENT_SECRET" \
      -v oauth_refresh_token="$OAUTH_REFRESH_TOKEN" >&2 || die "loading $f failed"
  done
}

prepare_maildir() { # the first time, copies stubs/mail/FOLDER/*.eml into the Maildir (*.seen.eml as read)
  local o=$MAIL_OS_USER eml rel p dir name stamp n=0
  install -d -o "$o" -g "$o" -m 700 "$MAILHOME" "$MAILDIR" "$MAILDIR"/{cur,new,tmp}
  [ -e "$MAILHOME/.demo-mail-loaded" ] && return 0
  log "putting the demo messages into $MAILDIR"
  while IFS= read -r -d '' eml; do
    rel=$(dirname "${eml#"$STUBS/mail/"}") dir=$MAILDIR
    if [ "$rel" != INBOX ]; then # Maildir++: Projects/Alpha lives in .Projects.Alpha, its parent in .Projects
      p=$rel
      while [ "$p" != . ]; do
        dir=$MAILDIR/.${p//\//.} p=$(dirname "$p")
        install -d -o "$o" -g "$o" -m 700 "$dir" "$dir"/{cur,new,tmp}
        install -o "$o" -g "$o" -m 600 /dev/null "$dir/maildirfolder"
      done
      dir=$MAILDIR/.${rel//\//.}
    fi
    stamp=$(sed -n '/^$/q;s/^Date: //p' "$eml")
    name="$(date -d "$stamp" +%s).M$((++n))P$$.obrivia"
    case $eml in *.seen.eml) name="cur/$name:2,S" ;; *) name="new/$name" ;; esac
    install -o "$o" -g "$o" -m 600 "$eml" "$dir/$name"
    touch -d "$stamp" "$dir/$name"
  done < <(find "$STUBS/mail" -name '*.eml' -print0 | sort -z)
  install -o "$o" -g "$o" -m 600 /dev/null "$MAILHOME/.demo-mail-loaded"
}

make_certs() { # a test CA and a certificate for "localhost" signed by it, for the submission server
  if [ ! -s "$TLS/localhost.crt" ]; then
    log "making a test CA and a certificate for localhost in $TLS"
    install -d -m 755 "$TLS"
    openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=OBRIVIA test CA" \
      -keyout "$TLS/ca.key" -out "$TLS/ca.crt" 2>/dev/null || die "openssl could not make the test CA"
    openssl req -newkey rsa:2048 -nodes -subj "/CN=localhost" -keyout "$TLS/localhost.key" 2>/dev/null |
      openssl x509 -req -CA "$TLS/ca.crt" -CAkey "$TLS/ca.key" -CAcreateserial -days 3650 \
        -extfile <(echo "subjectAltName=DNS:localhost") -out "$TLS/localhost.crt" 2>/dev/null ||
      die "openssl could not make the certificate for localhost"
  fi
  cat /etc/ssl/certs/ca-certificates.crt "$TLS/ca.crt" >"$SSL_CERT_FILE"
}

start_dovecot() {
  install -d -m 755 "$DOVE" "$DOVE/run" "$DOVE/state"
  printf '%s:{PLAIN}%s::::::\n' "$MAIL_USER" "$MAIL_PASSWORD" >"$DOVE/users.new"
  cat >"$DOVE/oauth2.conf.new" <<EOF
introspection_mode = post
introspection_url = $OAUTH_URL/introspect
force_introspection = yes
username_attribute = username
active_attribute = active
active_value = true
EOF
  cat >"$DOVE/dovecot.conf.new" <<EOF
# Written by stubs/services.sh: a private dovecot for the mail module's tests and demos.
base_dir = $DOVE/run
state_dir = $DOVE/state
instance_name = obrivia-dovecot
log_path = $DOVE/dovecot.log
protocols = imap submission
listen = 127.0.0.1
ssl = yes
ssl_cert = <$TLS/localhost.crt
ssl_key = <$TLS/localhost.key
hostname = localhost
submission_relay_host = 127.0.0.1
submission_relay_port = $SMTP_PORT
disable_plaintext_auth = no
auth_mechanisms = plain login xoauth2 oauthbearer
first_valid_uid = 1
auth_failure_delay = 0
mail_location = maildir:$MAILDIR
passdb {
  driver = passwd-file
  args = $DOVE/users
  mechanisms = plain login
}
passdb {
  driver = oauth2
  args = $DOVE/oauth2.conf
  mechanisms = xoauth2 oauthbearer
}
userdb {
  driver = static
  args = uid=$MAIL_OS_USER gid=$MAIL_OS_USER home=$MAILHOME
}
namespace inbox {
  inbox = yes
  separator = /
  mailbox Sent {
    special_use = \\Sent
    auto = subscribe
  }
  mailbox Drafts {
    special_use = \\Drafts
    auto = subscribe
  }
  mailbox Trash {
    special_use = \\Trash
    auto = subscribe
  }
}
service imap-login {
  inet_listener imap {
    address = 127.0.0.1
    port = $IMAP_PORT
  }
  inet_listener imaps {
    port = 0
  }
}
service submission-login {
  inet_listener submission {
    address = 127.0.0.1
    port = $STARTTLS_PORT
  }
}
EOF
  local f changed=
  for f in users oauth2.conf dovecot.conf; do
    if cmp -s "$DOVE/$f.new" "$DOVE/$f"; then rm "$DOVE/$f.new"; else mv "$DOVE/$f.new" "$DOVE/$f"; changed=1; fi
  done
  chmod 644 "$DOVE/users"
  if ! up "$IMAP_PORT"; then
    clear_stale_pid "$DOVE/run/master.pid"
    log "starting dovecot on port $IMAP_PORT"
    dovecot -c "$DOVE/dovecot.conf" </dev/null >>"$DOVE/dovecot.log" 2>&1 ||
      die "dovecot did not start (see $DOVE/dovecot.log)"
  elif [ -n "$changed" ]; then
    log "dovecot settings changed: reloading"
    doveadm -c "$DOVE/dovecot.conf" reload || die "dovecot reload failed (see $DOVE/dovecot.log)"
  fi
  wait_up dovecot "$IMAP_PORT" 30 "$DOVE/dovecot.log"
  wait_up "dovecot submission" "$STARTTLS_PORT" 30 "$DOVE/dovecot.log"
}

start_smtp() { # aiosmtpd's Mailbox handler drops every message, for any recipient, into the user's INBOX
  if ! up "$SMTP_PORT"; then
    log "starting aiosmtpd on port $SMTP_PORT"
    setsid runuser -u "$MAIL_OS_USER" -- /usr/bin/python3 -m aiosmtpd -n -u -l "127.0.0.1:$SMTP_PORT" \
      -c aiosmtpd.handlers.Mailbox "$MAILDIR" </dev/null >>"$OBRIVIA_STATE/smtp.log" 2>&1 &
  fi
  wait_up aiosmtpd "$SMTP_PORT" 30 "$OBRIVIA_STATE/smtp.log"
}

start_oauth() { # builds stubs/OAuthProvider outside the repo (only when its sources changed) and runs it
  local src=$OBRIVIA_STATE/oauth-src bin=$OBRIVIA_STATE/oauth-bin hash
  if ! up "$OAUTH_PORT"; then
    hash=$(cat "$STUBS/OAuthProvider"/*.vb "$STUBS/OAuthProvider"/*.vbproj | sha256sum)
    if [ ! -f "$bin/OAuthProvider.dll" ] || [ "$(cat "$bin/.source-hash" 2>/dev/null)" != "$hash" ]; then
      log "building the OAuth provider stand-in"
      rm -rf "$src" && mkdir -p "$src"
      cp "$STUBS/OAuthProvider"/*.vb "$STUBS/OAuthProvider"/*.vbproj "$src/"
      DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1 dotnet build "$src/OAuthProvider.vbproj" -c Release \
        -o "$bin" --disable-build-servers </dev/null >"$OBRIVIA_STATE/oauth-build.log" 2>&1 ||
        die "building OAuthProvider failed (see $OBRIVIA_STATE/oauth-build.log)"
      echo "$hash" >"$bin/.source-hash"
    fi
    log "starting the OAuth provider on port $OAUTH_PORT"
    setsid dotnet "$bin/OAuthProvider.dll" --port "$OAUTH_PORT" --client-id "$OAUTH_CLIENT_ID" \
      --client-secret "$OAUTH_CLIENT_SECRET" --refresh-token "$OAUTH_REFRESH_TOKEN" --user "$MAIL_USER" \
      </dev/null >>"$OBRIVIA_STATE/oauth.log" 2>&1 &
  fi
  wait_up "OAuth provider" "$OAUTH_PORT" 60 "$OBRIVIA_STATE/oauth.log"
}

main() {
  install_packages
  mkdir -p "$OBRIVIA_STATE" "$OBRIVIA_DATA"
  chmod 755 "$OBRIVIA_STATE"
  [ -w "$OBRIVIA_DATA" ] || die "$OBRIVIA_DATA is not writable"
  start_postgres
  prepare_maildir
  start_oauth
  make_certs
  start_dovecot
  start_smtp
  local v
  for v in "${EXPORTS[@]}"; do printf "export %s='%s'\n" "$v" "${!v//\'/\'\\\'\'}"; done >"$OBRIVIA_STATE/services.env"
  log "all services answer; settings in $OBRIVIA_STATE/services.env"
}

main >&2 # the only stdout of this script is the settings below
cat "$OBRIVIA_STATE/services.env"
