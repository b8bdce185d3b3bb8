#!/bin/bash
# Starts or stops the mail and name servers of this machine that the service and the web app talk to,
# all from Debian's packages, configured under run/mail and started directly (not as system services):
#   postfix   SMTP on 127.0.0.1:25; delivers mail.test to the mailboxes below, every address of the bounce
#             domain bounce.test to one catch-all mailbox, refuses unknown recipients of these domains;
#             relays for 127.0.0.1 or after AUTH LOGIN, but sends nothing off this machine: outside mail
#             comes back as a bounce to its return path.
#   dovecot   POP3 on 127.0.0.1:110 over the same mailboxes; the logins of postfix's AUTH as well.
#   dnsmasq   DNS on 127.0.0.1:10053 (the DnsMxServer setting): MX of mail.test and bounce.test is localhost.
# Mailboxes (login / password):  alice@mail.test / alice   bob@mail.test / bob   unsub@mail.test / unsub
#                                offers@mail.test / offers   bounce@bounce.test / bounce (catch-all of bounce.test)
# usage: bash scripts/mail.sh start|stop
set -eu
ROOT=$(cd "$(dirname "$0")/.." && pwd)
RUN=$ROOT/run/mail
PF=$RUN/postfix
DC=$RUN/dovecot
BOXES=$RUN/mailboxes
USERS="alice@mail.test:alice bob@mail.test:bob unsub@mail.test:unsub offers@mail.test:offers bounce@bounce.test:bounce"

. "$ROOT/scripts/lib.sh"
wait_port() { for _ in $(seq 1 120); do port_open "$1" && return 0; sleep 0.25; done; return 1; }

configure() {
  mkdir -p "$PF/spool" "$PF/data" "$DC/base" "$DC/state" "$BOXES"
  chown mail:mail "$BOXES"
  chown postfix "$PF/data"
  : > "$PF/mailboxes"
  : > "$DC/users"
  for u in $USERS; do
    local addr=${u%%:*} pass=${u#*:}
    echo "$addr ${addr#*@}/${addr%@*}/" >> "$PF/mailboxes"
    echo "$addr:{PLAIN}$pass::::::" >> "$DC/users"
  done
  echo "@bounce.test bounce.test/bounce/" >> "$PF/mailboxes"
  cat > "$PF/main.cf" <<CF
compatibility_level = 3.6
queue_directory = $PF/spool
data_directory = $PF/data
maillog_file_prefixes = $RUN
maillog_file = $RUN/postfix.log
myhostname = smtp.test
inet_interfaces = 127.0.0.1
inet_protocols = ipv4
mynetworks = 127.0.0.0/8
mydestination =
alias_maps =
alias_database =
local_recipient_maps =
virtual_mailbox_domains = mail.test bounce.test
virtual_mailbox_base = $BOXES
virtual_mailbox_maps = texthash:$PF/mailboxes
virtual_minimum_uid = 8
virtual_uid_maps = static:$(id -u mail)
virtual_gid_maps = static:$(id -g mail)
default_transport = error:5.4.4 nothing is sent off this machine
relay_transport = error:5.4.4 nothing is sent off this machine
# outside mail is taken and then bounced; only addresses of this machine's domains are checked at RCPT
smtpd_reject_unlisted_recipient = no
smtpd_recipient_restrictions = check_recipient_access inline:{mail.test=reject_unlisted_recipient, bounce.test=reject_unlisted_recipient}
smtpd_sasl_auth_enable = yes
smtpd_sasl_type = dovecot
smtpd_sasl_path = $DC/auth
smtpd_relay_restrictions = permit_mynetworks, permit_sasl_authenticated, reject_unauth_destination
biff = no
CF
  cat > "$PF/master.cf" <<CF
smtp      inet  n       -       n       -       -       smtpd
pickup    unix  n       -       n       60      1       pickup
cleanup   unix  n       -       n       -       0       cleanup
qmgr      unix  n       -       n       300     1       qmgr
rewrite   unix  -       -       n       -       -       trivial-rewrite
bounce    unix  -       -       n       -       0       bounce
defer     unix  -       -       n       -       0       bounce
trace     unix  -       -       n       -       0       bounce
verify    unix  -       -       n       -       1       verify
flush     unix  n       -       n       1000?   0       flush
proxymap  unix  -       -       n       -       -       proxymap
showq     unix  n       -       n       -       -       showq
error     unix  -       -       n       -       -       error
retry     unix  -       -       n       -       -       error
discard   unix  -       -       n       -       -       discard
virtual   unix  -       n       n       -       -       virtual
anvil     unix  -       -       n       -       1       anvil
scache    unix  -       -       n       -       1       scache
postlog   unix-dgram n  -       n       -       1       postlogd
CF
  cat > "$DC/dovecot.conf" <<CF
protocols = pop3
listen = 127.0.0.1
base_dir = $DC/base
state_dir = $DC/state
log_path = $RUN/dovecot.log
ssl = no
disable_plaintext_auth = no
auth_mechanisms = plain login
first_valid_uid = $(id -u mail)
mail_location = maildir:$BOXES/%d/%n
pop3_uidl_format = %08Xu%08Xv
passdb {
  driver = passwd-file
  args = scheme=PLAIN username_format=%u $DC/users
}
userdb {
  driver = static
  args = uid=mail gid=mail home=$BOXES/%d/%n
}
service auth {
  unix_listener $DC/auth {
    mode = 0666
  }
}
CF
  cat > "$RUN/dnsmasq.conf" <<CF
port=10053
listen-address=127.0.0.1
bind-interfaces
no-resolv
no-hosts
no-poll
user=root
log-facility=$RUN/dnsmasq.log
mx-host=mail.test,localhost,10
mx-host=bounce.test,localhost,10
CF
}

start() {
  configure
  if ! alive "$RUN/dovecot.pid"; then
    dovecot -F -c "$DC/dovecot.conf" >>"$RUN/dovecot.log" 2>&1 &
    echo $! > "$RUN/dovecot.pid"
    wait_port 110 || { echo "dovecot did not start, see $RUN/dovecot.log" >&2; exit 1; }
  fi
  if ! alive "$RUN/postfix.pid"; then
    [ -d "$PF/spool/maildrop" ] || postfix -c "$PF" set-permissions >/dev/null 2>&1
    postfix -c "$PF" start >/dev/null 2>&1 && wait_port 25 ||
      { echo "postfix did not start, see $RUN/postfix.log" >&2; exit 1; }
    tr -d ' ' < "$PF/spool/pid/master.pid" > "$RUN/postfix.pid"
  fi
  if ! alive "$RUN/dnsmasq.pid"; then
    dnsmasq -k -C "$RUN/dnsmasq.conf" --pid-file= >>"$RUN/dnsmasq.log" 2>&1 &
    echo $! > "$RUN/dnsmasq.pid"
    wait_port 10053 || sleep 1
  fi
  echo "mail up: SMTP 127.0.0.1:25, POP3 127.0.0.1:110, DNS 127.0.0.1:10053"
}

stop() {
  stop_pids "$RUN" dnsmasq postfix dovecot
  echo "mail stopped"
}

run_command "${1:-}"
