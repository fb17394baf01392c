#!/bin/bash
# Builds every project and runs all tests, with the local servers and the certificate they use:
# aiosmtpd (SMTP, port 2525), Dovecot (POP3 2110, IMAP 2143, tests/dovecot.conf) and a new
# self-signed certificate, as a .pfx file and in Mono's user store.
set -e
cd "$(dirname "$0")"
T=/tmp/backend-test
rm -rf $T && mkdir -p $T/home/test/Maildir/{cur,new,tmp} $T/cert
echo 'test:{PLAIN}secret' > $T/passwd
chown -R nobody:nogroup $T/home
export MONO_IOMAP=all TEST_DIR=$T TEST_SMTP_PORT=2525 TEST_POP3_PORT=2110 TEST_IMAP_PORT=2143
export TEST_CERT_NAME="Backend Test Signer" TEST_PFX=$T/cert/signer.pfx TEST_PFX_PASS=test1234
/usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:$TEST_SMTP_PORT -c aiosmtpd.handlers.Mailbox $T/smtp &
SMTP_PID=$!
trap 'kill $SMTP_PID; [ -f $T/dovecot/master.pid ] && kill $(cat $T/dovecot/master.pid)' EXIT
dovecot -c "$PWD/tests/dovecot.conf"
openssl req -x509 -newkey rsa:2048 -nodes -days 30 -subj "/CN=$TEST_CERT_NAME" -keyout $T/cert/key.pem -out $T/cert/cert.pem 2>/dev/null
openssl pkcs12 -export -in $T/cert/cert.pem -inkey $T/cert/key.pem -out $TEST_PFX -passout pass:$TEST_PFX_PASS \
  -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1
openssl x509 -in $T/cert/cert.pem -outform DER -out $T/cert/signer.cer
export TEST_CERT_SERIAL=$(openssl x509 -in $T/cert/cert.pem -noout -serial | cut -d= -f2)
certmgr -add -c My $T/cert/signer.cer > /dev/null
certmgr -importKey -c -p $TEST_PFX_PASS My $TEST_PFX > /dev/null
dotnet build Backend.slnx
dotnet test Backend.slnx --no-build
