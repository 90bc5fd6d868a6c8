#!/usr/bin/env bash
# Installs on a fresh Debian machine all that building, running and testing need, then restores.
set -euo pipefail
cd "$(dirname "$0")"
packages="mono-complete mono-4.0-service libgdiplus mono-csharp-shell sqlite3 poppler-utils python3-aiosmtpd wkhtmltopdf ghostscript dovecot-pop3d dovecot-imapd
  libreoffice-writer-nogui libreoffice-calc-nogui libreoffice-impress-nogui"
missing=$(for p in $packages; do dpkg -s "$p" >/dev/null 2>&1 || echo "$p"; done)
if [ -n "$missing" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing
fi
dotnet restore Backend.slnx
