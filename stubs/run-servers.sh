#!/usr/bin/env bash
# Stand-in mail servers for the tests and the example, all on loopback:
#  - IMAP: Dovecot (Debian's dovecot-imapd) with a config of its own, implicit TLS (imaps) with a
#    certificate for localhost made here, a passwd-file user, the Maildir given to the user mail;
#  - SMTP: the console in stubs/SmtpStub, delivering each message into that Maildir.
# Usage: stubs/run-servers.sh COMMAND...  Runs COMMAND with MAIL_HOST, IMAP_PORT, SMTP_PORT,
# MAIL_USER, MAIL_PASSWORD, MAIL_ADDRESS and SSL_CERT_FILE in its environment, then stops both.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
if ! command -v dovecot >/dev/null || ! command -v openssl >/dev/null; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq dovecot-imapd openssl >/dev/null
fi
work=$(mktemp -d) && chmod 755 "$work"
export MAIL_HOST=localhost IMAP_PORT=${IMAP_PORT:-10993} SMTP_PORT=${SMTP_PORT:-10025}
export MAIL_USER=tester MAIL_PASSWORD=tester-pass MAIL_ADDRESS=tester@localhost
export MAILDIR=$work/mail SSL_CERT_FILE=$work/cert.pem
openssl req -x509 -newkey rsa:2048 -nodes -days 2 -subj /CN=localhost -addext subjectAltName=DNS:localhost \
  -keyout "$work/key.pem" -out "$SSL_CERT_FILE" 2>/dev/null
mkdir -p "$MAILDIR"/{cur,new,tmp} "$work/run"
chown -R mail:mail "$MAILDIR"
echo "$MAIL_USER:{PLAIN}$MAIL_PASSWORD" > "$work/passwd"
cat > "$work/dovecot.conf" <<EOF
base_dir = $work/run
log_path = $work/dovecot.log
protocols = imap
listen = 127.0.0.1
ssl = required
ssl_cert = <$work/cert.pem
ssl_key = <$work/key.pem
first_valid_uid = 1
passdb {
  driver = passwd-file
  args = $work/passwd
}
userdb {
  driver = static
  args = uid=mail gid=mail home=$MAILDIR mail=maildir:$MAILDIR
}
namespace inbox {
  inbox = yes
}
service imap-login {
  inet_listener imap {
    port = 0
  }
  inet_listener imaps {
    port = $IMAP_PORT
    ssl = yes
  }
}
EOF
dotnet build "$here/SmtpStub" -o "$work/smtp" --nologo -v q
dovecot -c "$work/dovecot.conf"
dotnet "$work/smtp/SmtpStub.dll" > "$work/smtp.log" 2>&1 &
trap 'kill $! $(cat "$work/run/master.pid") 2>/dev/null; rm -rf "$work"' EXIT
for port in "$IMAP_PORT" "$SMTP_PORT"; do
  for _ in $(seq 100); do (echo > "/dev/tcp/127.0.0.1/$port") 2>/dev/null && break; sleep 0.2; done
done
"$@"
