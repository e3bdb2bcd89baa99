#!/bin/bash
# STAND-IN SETUP: points the fixed host names the code calls at this machine (127.0.0.1), where
# stubs/HttpStandIn (the stand-in for those services) answers on port 443 (HTTPS) and plain ports.
# Makes a local CA and a server certificate for those names and has Debian and Mono trust the CA.
# Gives Mono's machine registry the .NET Framework setup keys a Windows host has.
# Run as root, by .ci/run and by hand; running it again changes nothing.
# Output: /etc/httpstandin/{ca.crt,ca.key,server.crt,server.key,server.pfx}; server.pfx (no password)
# is what `HttpStandIn.exe --https-port 443 --cert /etc/httpstandin/server.pfx` takes.
set -euo pipefail

HOSTS="api.e2ma.net rsvc1.e2ma.net production.plaid.com rest.avatax.com sandbox-rest.avatax.com
login.microsoftonline.com oauth2.googleapis.com accounts.google.com apidata.googleusercontent.com
www.googleapis.com www.google.com upload.box.com
admin.vendor.example admin.evrebex.example admin.helpdesk.example support.vendor.example sftp.partner.example
vpayment.example translations.example attachment-links.example"
HOSTS=$(echo $HOSTS)
DIR=/etc/httpstandin

# 1. /etc/hosts: one marked block, rewritten in place (the file may be a mount, so no rename).
tmp=$(mktemp)
sed '/^# BEGIN HttpStandIn$/,/^# END HttpStandIn$/d' /etc/hosts > "$tmp"
{ echo "# BEGIN HttpStandIn"; echo "127.0.0.1 $HOSTS"; echo "# END HttpStandIn"; } >> "$tmp"
cmp -s "$tmp" /etc/hosts || cat "$tmp" > /etc/hosts
rm -f "$tmp"

# 2. Local CA (made once) and a server certificate for the names (made again when the names change).
mkdir -p "$DIR"
cd "$DIR"
if [ ! -f ca.key ] || [ ! -f ca.crt ]; then
    openssl req -x509 -newkey rsa:2048 -nodes -keyout ca.key -out ca.crt -days 3650 \
        -subj "/CN=HttpStandIn local test CA" \
        -addext "basicConstraints=critical,CA:TRUE" -addext "keyUsage=critical,keyCertSign,cRLSign" 2>/dev/null
    rm -f server.crt
fi
chmod 600 ca.key
SAN="DNS:localhost,IP:127.0.0.1"
for h in $HOSTS; do SAN="$SAN,DNS:$h"; done
if [ ! -f server.crt ] || [ ! -f server.pfx ] || [ "$(cat names 2>/dev/null)" != "$SAN" ]; then
    openssl req -newkey rsa:2048 -nodes -keyout server.key -out server.csr -subj "/CN=HttpStandIn" 2>/dev/null
    printf 'subjectAltName=%s\nbasicConstraints=CA:FALSE\nkeyUsage=digitalSignature,keyEncipherment\nextendedKeyUsage=serverAuth\n' "$SAN" > server.ext
    openssl x509 -req -in server.csr -CA ca.crt -CAkey ca.key -CAcreateserial -days 3650 -sha256 \
        -extfile server.ext -out server.crt 2>/dev/null
    # Mono reads only the older PKCS#12 ciphers.
    openssl pkcs12 -export -in server.crt -inkey server.key -certfile ca.crt -out server.pfx -passout pass: \
        -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1
    rm -f server.csr server.ext
    echo "$SAN" > names
fi
chmod 644 server.pfx

# 3. Trust the CA: Debian's store, then Mono's (cert-sync).
if ! cmp -s ca.crt /usr/local/share/ca-certificates/httpstandin-ca.crt; then
    cp ca.crt /usr/local/share/ca-certificates/httpstandin-ca.crt
    update-ca-certificates >/dev/null
fi
cert-sync --quiet /etc/ssl/certs/ca-certificates.crt >/dev/null

# 4. Mono's machine registry (Registry.LocalMachine: a folder per key, in lower case, under $MONO_REGISTRY_PATH
#    or else /etc/mono/registry, the key's values in its values.xml) gets the .NET Framework setup keys and
#    values that a Windows host with .NET Framework 4.8 has.
NDP="${MONO_REGISTRY_PATH:-/etc/mono/registry}/LocalMachine/software/microsoft/net framework setup/ndp"
regkey() { # regkey KEY NAME:TYPE:VALUE ... (TYPE string or int)
    local k="$NDP/${1,,}" v n t x; shift; mkdir -p "$k"
    { echo "<values>"; for v in "$@"; do IFS=: read -r n t x <<< "$v"; echo "<value name=\"$n\" type=\"$t\">$x</value>"; done
      echo "</values>"; } > "$k/values.xml"
}
regkey v2.0.50727 Install:int:1 SP:int:2 Version:string:2.0.50727.4927
regkey v3.0 Install:int:1 SP:int:2 Version:string:3.0.30729.4926
regkey v3.5 Install:int:1 SP:int:1 Version:string:3.5.30729.4926
regkey v4/Client Install:int:1 Release:int:528049 Version:string:4.8.03761
regkey v4/Full Install:int:1 Release:int:528049 Version:string:4.8.03761
regkey v4.0/Client Install:int:1 Version:string:4.0.0.0
echo "setup-hosts: $(echo $HOSTS | wc -w) names -> 127.0.0.1; certificate $DIR/server.pfx; .NET Framework 4.8 keys in Mono's registry"
