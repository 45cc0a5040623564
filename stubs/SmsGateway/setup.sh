#!/usr/bin/env bash
# Makes this machine (and Mono, through the ca-certificates-mono hook that runs cert-sync) trust the
# SMS gateway stand-in's self-signed certificate, so https through its CONNECT proxy works unchanged.
set -euo pipefail
cp "$(dirname "$0")/gateway.crt" /usr/local/share/ca-certificates/smsgateway-standin.crt
update-ca-certificates >/dev/null 2>&1
cert-sync /etc/ssl/certs/ca-certificates.crt >/dev/null
