#!/bin/bash
# Starts an FTP server on 127.0.0.1 for trying qualenia's FTP jobs (upload of Product.txt/Customer.txt,
# the Neto order download). The server is Debian's pure-ftpd, with one virtual user and explicit TLS
# allowed but not forced: the Neto listing asks for TLS, the other requests don't. Its self-signed
# certificate is added to Mono's user trust store while the server runs, so the TLS listing validates.
#   001_qualenia/ftp-try.sh start|stop
# Settings: FTP_PORT (2121), FTP_USER (qtest), FTP_PASS (qtest), FTP_ROOT (/tmp/qualenia-ftp).
# qualenia.ini lines 15-17: ftp://127.0.0.1:<FTP_PORT>, <FTP_USER>, <FTP_PASS>.
# Neto orders are fetched from <FTP_ROOT>/orders; uploads land in <FTP_ROOT> (or product/, customer/ for Neto).
set -e
PORT=${FTP_PORT:-2121}; USER_=${FTP_USER:-qtest}; PASS=${FTP_PASS:-qtest}; ROOT=${FTP_ROOT:-/tmp/qualenia-ftp}
RUN=$ROOT.run
case "$1" in
start)
    command -v pure-ftpd >/dev/null || DEBIAN_FRONTEND=noninteractive apt-get install -y pure-ftpd >/dev/null
    mkdir -p "$ROOT/orders" "$ROOT/product" "$ROOT/customer" "$RUN"
    chown -R nobody:nogroup "$ROOT"
    openssl req -x509 -newkey rsa:2048 -nodes -days 30 -subj "/CN=127.0.0.1" -addext "subjectAltName=IP:127.0.0.1" \
        -keyout "$RUN/key.pem" -out "$RUN/cert.crt" 2>/dev/null
    cat "$RUN/key.pem" "$RUN/cert.crt" > "$RUN/cert.pem"
    cert-sync --quiet --user "$RUN/cert.crt"
    rm -f "$RUN/passwd" "$RUN/passwd.pdb"
    printf '%s\n%s\n' "$PASS" "$PASS" | pure-pw useradd "$USER_" -u nobody -g nogroup -d "$ROOT" -f "$RUN/passwd" >/dev/null
    pure-pw mkdb "$RUN/passwd.pdb" -f "$RUN/passwd"
    pure-ftpd -B -S 127.0.0.1,$PORT -l puredb:"$RUN/passwd.pdb" -E -A -Y 1 -2 "$RUN/cert.pem" -p 30000:30009 -g "$RUN/pid"
    sleep 1
    echo "FTP on ftp://127.0.0.1:$PORT (user $USER_), root $ROOT"
    ;;
stop)
    [ -f "$RUN/pid" ] && kill "$(cat "$RUN/pid")" 2>/dev/null || true
    rm -f "$RUN/pid"
    # take the test certificate out of Mono's user trust store again
    [ -f "$RUN/cert.crt" ] && rm -f ~/.config/.mono/new-certs/Trust/*"$(openssl x509 -noout -hash -in "$RUN/cert.crt" 2>/dev/null)"* 2>/dev/null || true
    ;;
*) echo "usage: $0 start|stop"; exit 1 ;;
esac
