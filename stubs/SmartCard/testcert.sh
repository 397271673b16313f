#!/usr/bin/env bash
# The stand-in for the smart card: makes a test certificate like a card's (issuer "Buypass Class 3 Test CA",
# key usage non-repudiation, with its private key) and puts it in Mono's CurrentUser\My store, its CA among the
# user's trusted roots. No code passes the program's check; the check finds this certificate.
#   testcert.sh install [folder]   (folder for the files made; default a temporary one)
#   testcert.sh remove             (takes away all that install put in: the certificate, its key pair, the CA)
# Install takes away an earlier test certificate first: with two, the program would ask which to use.
set -euo pipefail
mono_dir="${XDG_CONFIG_HOME:-$HOME/.config}/.mono"
remove() {
  for f in "$mono_dir"/certs/My/*.cer "$mono_dir"/certs/Trust/*.cer; do
    [ -e "$f" ] || continue
    openssl x509 -inform DER -in "$f" -noout -issuer 2>/dev/null | grep -q "Buypass Class 3 Test CA" || continue
    # The private key that certmgr -importKey put among Mono's key pairs: the one with the certificate's modulus.
    modulus=$(openssl x509 -inform DER -in "$f" -noout -modulus | cut -d= -f2 | basenc --base16 -d | base64 -w0)
    grep -lF "<Modulus>$modulus</Modulus>" "$mono_dir"/keypairs/*.xml 2>/dev/null | xargs -r -d '\n' rm -f || true
    rm -f "$f"
  done
  for f in "$mono_dir"/new-certs/Trust/*; do
    [ -e "$f" ] || continue
    if openssl x509 -in "$f" -noout -subject 2>/dev/null | grep -q "Buypass Class 3 Test CA"; then rm -f "$f"; fi
  done
}
remove
[ "${1:-install}" = remove ] && exit 0
dir="${2:-$(mktemp -d)}"
mkdir -p "$dir" && cd "$dir"
openssl req -x509 -newkey rsa:2048 -nodes -keyout ca.key -out ca.crt -days 30 \
  -subj "/C=NO/O=Test/CN=Buypass Class 3 Test CA" 2>/dev/null
# Mono's store loses a key whose private exponent is shorter in bytes than the modulus, or a prime or CRT value
# shorter than half of it: such a key is made again.
full_length() {
  openssl rsa -in "$1" -noout -text | awk '/^[a-zA-Z]/ {f = $1} /^ +[0-9a-f][0-9a-f](:|$)/ {gsub(/[ :]/, ""); h[f] = h[f] $0}
    END {for (f in h) {sub(/^00/, "", h[f]); n[f] = length(h[f]) / 2}; m = n["modulus:"]
         exit !(n["privateExponent:"] == m && n["prime1:"] == m / 2 && n["prime2:"] == m / 2 &&
                n["exponent1:"] == m / 2 && n["exponent2:"] == m / 2 && n["coefficient:"] == m / 2)}'
}
until openssl genrsa -out user.key 2048 2>/dev/null && full_length user.key; do :; done
openssl req -new -key user.key -out user.csr \
  -subj "/C=NO/O=Testpraksis/CN=Lege Test/serialNumber=9578-4050-000000001" 2>/dev/null
printf "keyUsage=critical,nonRepudiation,digitalSignature\n" > ext.cnf
openssl x509 -req -in user.csr -CA ca.crt -CAkey ca.key -CAcreateserial -out user.crt -days 30 -extfile ext.cnf 2>/dev/null
openssl x509 -in user.crt -outform DER -out user.cer
# Mono reads only the older PKCS#12 ciphers and MAC.
openssl pkcs12 -export -inkey user.key -in user.crt -out user.p12 -passout pass:test \
  -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 2>/dev/null \
|| openssl pkcs12 -export -legacy -inkey user.key -in user.crt -out user.p12 -passout pass:test \
  -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1
cert-sync --user ca.crt >/dev/null
certmgr -add -c My user.cer >/dev/null
certmgr -importKey -c -p test My user.p12 >/dev/null
echo "$dir"
