#!/usr/bin/env bash
# Installs what is missing from Debian's packages and starts the local servers on 127.0.0.1:
# MariaDB (ticket database from core/schema.sql, Manager stand-in from stubs/Manager/manager.sql),
# dovecot (IMAP, POP3; one user, plain login, Maildir) and an SMTP receiver (aiosmtpd, Maildir).
# A second run reuses what is running. Settings (environment, defaults below):
#   TELVIMEX_RUN, TELVIMEX_DB_PORT, TELVIMEX_IMAP_PORT, TELVIMEX_POP3_PORT, TELVIMEX_SMTP_PORT,
#   TELVIMEX_MAIL_USER, TELVIMEX_MAIL_PASSWORD
set -eu
top=$(cd "$(dirname "$0")/.." && pwd)
RUN=${TELVIMEX_RUN:-/tmp/telvimex}
DB_PORT=${TELVIMEX_DB_PORT:-3307}
IMAP_PORT=${TELVIMEX_IMAP_PORT:-1143}
POP3_PORT=${TELVIMEX_POP3_PORT:-1110}
SMTP_PORT=${TELVIMEX_SMTP_PORT:-2525}
MAIL_USER=${TELVIMEX_MAIL_USER:-ticket}
MAIL_PASSWORD=${TELVIMEX_MAIL_PASSWORD:-geheim}

need=""
for p in mono-complete mariadb-server dovecot-imapd dovecot-pop3d python3-aiosmtpd; do
  dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"
done
if [ -n "$need" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null
fi

listening() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }
wait_for() { for _ in $(seq 1 60); do listening "$1" && return 0; sleep 0.5; done; echo "servers: port $1 did not open" >&2; exit 1; }
mkdir -p "$RUN"

# MariaDB
sql() { mariadb --socket="$RUN/mysql.sock" -uroot "$@"; }
if ! listening "$DB_PORT"; then
  if [ ! -d "$RUN/mysql/mysql" ]; then
    mariadb-install-db --datadir="$RUN/mysql" --user=root --lower-case-table-names=1 \
      --auth-root-authentication-method=socket >/dev/null
  fi
  (mariadbd --datadir="$RUN/mysql" --user=root --port="$DB_PORT" --bind-address=127.0.0.1 \
    --socket="$RUN/mysql.sock" --pid-file="$RUN/mysql.pid" --lower-case-table-names=1 \
    --log-error="$RUN/mysql.log" >/dev/null 2>&1 &)
  wait_for "$DB_PORT"
fi
sql -e "CREATE DATABASE IF NOT EXISTS telvimex; CREATE DATABASE IF NOT EXISTS telvimex_manager;
  CREATE USER IF NOT EXISTS 'telvimex'@'127.0.0.1' IDENTIFIED BY 'telvimex';
  GRANT ALL ON telvimex.* TO 'telvimex'@'127.0.0.1'; GRANT ALL ON telvimex_manager.* TO 'telvimex'@'127.0.0.1';"
sql telvimex < "$top/core/schema.sql"
sql telvimex_manager < "$top/stubs/Manager/manager.sql"

# dovecot: IMAP and POP3
if ! listening "$IMAP_PORT"; then
  id vmail >/dev/null 2>&1 || useradd -r -M -s /usr/sbin/nologin vmail
  mkdir -p "$RUN/mail"; chown vmail:vmail "$RUN/mail"
  echo "$MAIL_USER:{PLAIN}$MAIL_PASSWORD" > "$RUN/dovecot.users"
  cat > "$RUN/dovecot.conf" <<EOF
base_dir = $RUN/dovecot
state_dir = $RUN/dovecot-state
log_path = $RUN/dovecot.log
protocols = imap pop3
listen = 127.0.0.1
ssl = no
disable_plaintext_auth = no
auth_mechanisms = plain login
mail_location = maildir:$RUN/mail/%u
pop3_uidl_format = %08Xu%08Xv
passdb {
  driver = passwd-file
  args = $RUN/dovecot.users
}
userdb {
  driver = static
  args = uid=vmail gid=vmail home=$RUN/mail/%u
}
service imap-login {
  inet_listener imap {
    port = $IMAP_PORT
  }
  inet_listener imaps {
    port = 0
  }
}
service pop3-login {
  inet_listener pop3 {
    port = $POP3_PORT
  }
  inet_listener pop3s {
    port = 0
  }
}
EOF
  dovecot -c "$RUN/dovecot.conf"
  wait_for "$IMAP_PORT"; wait_for "$POP3_PORT"
fi

# SMTP receiver: each mail it gets lands in $RUN/smtp (Maildir)
if ! listening "$SMTP_PORT"; then
  (nohup /usr/bin/python3 -m aiosmtpd -n -l "127.0.0.1:$SMTP_PORT" -c aiosmtpd.handlers.Mailbox "$RUN/smtp" \
    >"$RUN/smtp.log" 2>&1 &)
  wait_for "$SMTP_PORT"
fi

cat <<EOF
TELVIMEX_DB="Server=127.0.0.1;Port=$DB_PORT;Database=telvimex;User ID=telvimex;Password=telvimex"
TELVIMEX_MANAGER_DB="Server=127.0.0.1;Port=$DB_PORT;Database=telvimex_manager;User ID=telvimex;Password=telvimex"
IMAP 127.0.0.1:$IMAP_PORT, POP3 127.0.0.1:$POP3_PORT, user $MAIL_USER / $MAIL_PASSWORD; SMTP 127.0.0.1:$SMTP_PORT -> $RUN/smtp
EOF
