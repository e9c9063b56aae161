#!/usr/bin/env bash
# Makes the two test PKCS#12 files of the mandate e-signature (005 ImplSign -> 002 OpenTrust):
# DIR/authent.p12 (TLS client authentication) and DIR/sign.p12 (request signature), self-signed,
# with PASSWORD (default "mdtetest"). Legacy PBE (SHA1/3DES) so that Mono can read them.
# Usage: scripts/mdtecertif.sh DIR [PASSWORD]   (DIR is usually <InstallPath>/MdteCertif)
set -eu
dir=${1:?usage: $0 DIR [PASSWORD]}; pwd=${2:-mdtetest}
mkdir -p "$dir"; tmp=$(mktemp -d); trap 'rm -rf "$tmp"' EXIT
for name in authent sign; do
  [ -f "$dir/$name.p12" ] && continue
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=MDTE test $name" \
    -keyout "$tmp/$name.key" -out "$tmp/$name.crt" 2>/dev/null
  openssl pkcs12 -export -legacy -in "$tmp/$name.crt" -inkey "$tmp/$name.key" \
    -out "$dir/$name.p12" -passout "pass:$pwd" 2>/dev/null
done
