#!/usr/bin/env bash
# Starts the mail servers that runs and tests use, all on 127.0.0.1, with their files under DIR:
# the SMTP server (Debian's python3-aiosmtpd) on SMTP_PORT, delivering into DIR/smtp (a maildir),
# and Debian's dovecot with POP3 on POP3_PORT and IMAP on IMAP_PORT, whose users (USER=PASSWORD,
# default test=test) keep their mail in DIR/mailboxes/USER (a maildir), which the Graph server
# stand-in (stubs/Graph/GraphServer.py) serves on GRAPH_PORT as the mailbox of the Graph user USER.
#   Usage: servers.sh DIR [USER=PASSWORD ...]        Stop: servers.sh DIR stop
set -euo pipefail
dir=$(realpath -m "$1"); shift
: "${SMTP_PORT:=2525}" "${POP3_PORT:=1110}" "${IMAP_PORT:=1143}" "${GRAPH_PORT:=8088}"
if [ "${1:-}" = stop ]; then
  kill "$(cat "$dir/smtp.pid")" "$(cat "$dir/graph.pid")" 2>/dev/null || true
  doveadm -c "$dir/dovecot/dovecot.conf" stop 2>/dev/null || true
  exit 0
fi
mkdir -p "$dir"/smtp/{cur,new,tmp} "$dir/dovecot" "$dir/mailboxes"
: > "$dir/dovecot/users"
for pair in "${@:-test=test}"; do
  echo "${pair%%=*}:{PLAIN}${pair#*=}" >> "$dir/dovecot/users"
  mkdir -p "$dir/mailboxes/${pair%%=*}"/{cur,new,tmp}
done
cat > "$dir/dovecot/dovecot.conf" <<CONF
base_dir = $dir/dovecot/run
state_dir = $dir/dovecot/state
log_path = $dir/dovecot/dovecot.log
protocols = pop3 imap
listen = 127.0.0.1
ssl = no
disable_plaintext_auth = no
auth_mechanisms = plain login
first_valid_uid = 1
mail_location = maildir:$dir/mailboxes/%u
pop3_uidl_format = %08Xu%08Xv
passdb {
  driver = passwd-file
  args = $dir/dovecot/users
}
userdb {
  driver = static
  args = uid=mail gid=mail home=$dir/mailboxes/%u
}
service pop3-login {
  inet_listener pop3 {
    port = $POP3_PORT
  }
}
service imap-login {
  inet_listener imap {
    port = $IMAP_PORT
  }
  inet_listener imaps {
    port = 0
  }
}
service stats {
  unix_listener stats-reader {
    mode = 0666
  }
}
CONF
chmod a+rx "$dir" "$dir/dovecot"
chmod -R a+rwX "$dir/mailboxes"
dovecot -c "$dir/dovecot/dovecot.conf"
/usr/bin/python3 -m aiosmtpd -n -l "127.0.0.1:$SMTP_PORT" -c aiosmtpd.handlers.Mailbox "$dir/smtp" > "$dir/smtp.log" 2>&1 &
echo $! > "$dir/smtp.pid"
/usr/bin/python3 "$(dirname "$(realpath "$0")")/stubs/Graph/GraphServer.py" "$dir/mailboxes" "$GRAPH_PORT" > "$dir/graph.log" 2>&1 &
echo $! > "$dir/graph.pid"
for port in "$SMTP_PORT" "$POP3_PORT" "$IMAP_PORT" "$GRAPH_PORT"; do
  for _ in $(seq 50); do (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null && break; sleep 0.2; done
done
