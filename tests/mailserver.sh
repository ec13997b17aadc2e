#!/bin/bash
# POP3 (dovecot, 127.0.0.1:110) and SMTP (aiosmtpd Mailbox, 127.0.0.1:25) on one Maildir under $1.
# User mlt, password mltpass. Run as root.
set -e
D=$(realpath -m "${1:?folder}")
command -v dovecot >/dev/null && /usr/bin/python3 -c "import aiosmtpd" 2>/dev/null ||
  { apt-get update -q && DEBIAN_FRONTEND=noninteractive apt-get install -y -q dovecot-pop3d python3-aiosmtpd; }
mkdir -p "$D"/Maildir/{cur,new,tmp}
echo "mlt:{PLAIN}mltpass" > "$D/passwd"
cat > "$D/dovecot.conf" <<END
protocols = pop3
listen = 127.0.0.1
ssl = no
disable_plaintext_auth = no
base_dir = $D/run
state_dir = $D/state
log_path = $D/dovecot.log
mail_location = maildir:$D/Maildir
passdb {
  driver = passwd-file
  args = $D/passwd
}
userdb {
  driver = static
  args = uid=nobody gid=nogroup home=$D
}
END
chown -R nobody:nogroup "$D"
chmod 755 "$D"
dovecot -c "$D/dovecot.conf" 2>>"$D/dovecot.log" || { cat "$D/dovecot.log"; exit 1; }
nohup /usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:25 -c aiosmtpd.handlers.Mailbox "$D/Maildir" > "$D/smtp.log" 2>&1 &
timeout 20 bash -c 'until (exec 3<>/dev/tcp/127.0.0.1/25) 2>/dev/null; do sleep 0.2; done' || { cat "$D/smtp.log"; exit 1; }
