#!/bin/sh
# Certificates for the gateway stand-in (stubs/gateway), a plain stand-in for the payment
# gateway, which can't be had here. Makes in stubs/certs a CA, a server certificate for
# localhost (server.p12) and a client certificate (client.p12), both PKCS#12 files in the
# legacy encryption that Mono reads, with the password given (default webpay-stub), and puts
# the CA into Mono's trust store of the user who runs it. Nothing it makes is committed.
set -e
pass=${1:-webpay-stub}
cd "$(dirname "$0")"
mkdir -p certs
cd certs
if [ ! -f client.p12 ]; then
    printf 'subjectAltName=DNS:localhost\n' > server.ext
    openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=Webpay stand-in CA $(date +%s)" -keyout ca.key -out ca.pem
    for who in server client; do
        cn=localhost; [ $who = client ] && cn="Webpay stand-in client"
        openssl req -newkey rsa:2048 -nodes -subj "/CN=$cn" -keyout $who.key -out $who.csr
        ext=; [ $who = server ] && ext="-extfile server.ext"
        openssl x509 -req -days 3650 -in $who.csr -CA ca.pem -CAkey ca.key -CAcreateserial $ext -out $who.pem
        openssl pkcs12 -export -legacy -in $who.pem -inkey $who.key -passout "pass:$pass" -out $who.p12
    done
fi
cert-sync --user ca.pem
