#!/usr/bin/env bash
# Signs a message as the network does, with an enveloped rsa-sha256 signature made with the local
# bank key that start.sh made (run/bank.key): ./sign.sh message.xml > signed.xml
set -eu
key="$(dirname "$0")/run/bank.key"
template=$(mktemp)
trap 'rm -f "$template"' EXIT
signature='<Signature xmlns="http://www.w3.org/2000/09/xmldsig#"><SignedInfo><CanonicalizationMethod Algorithm="http://www.w3.org/TR/2001/REC-xml-c14n-20010315"/><SignatureMethod Algorithm="http://www.w3.org/2001/04/xmldsig-more#rsa-sha256"/><Reference URI=""><Transforms><Transform Algorithm="http://www.w3.org/2000/09/xmldsig#enveloped-signature"/></Transforms><DigestMethod Algorithm="http://www.w3.org/2001/04/xmlenc#sha256"/><DigestValue/></Reference></SignedInfo><SignatureValue/></Signature>'
# The signature goes in as the last child of the root element.
sed -z "s|\(</[^<>]*>\s*\)\$|$signature\1|" "${1:-/dev/stdin}" > "$template"
xmlsec1 --sign --privkey-pem "$key" "$template"
