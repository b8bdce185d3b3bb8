#!/bin/bash
# Installs from Debian's packages what the build, the tests and the programs need. Idempotent and quiet.
# usage: bash scripts/setup.sh
set -eu
PKGS="mono-runtime mono-devel libmono-system-windows-forms4.0-cil libmono-system-web4.0-cil
  libmono-system-web-services4.0-cil libmono-system-data4.0-cil libmono-system-design4.0-cil
  libmono-system-serviceprocess4.0-cil libmono-system-configuration-install4.0-cil
  mono-4.0-service mono-fastcgi-server4 nginx-light xvfb xauth imagemagick xdotool curl
  mariadb-server postfix dovecot-pop3d dnsmasq"
missing=""
for p in $PKGS; do dpkg -s "$p" >/dev/null 2>&1 || missing="$missing $p"; done
if [ -n "$missing" ]; then
  export DEBIAN_FRONTEND=noninteractive
  echo "postfix postfix/main_mailer_type select No configuration" | debconf-set-selections
  apt-get update -qq
  apt-get install -y -qq --no-install-recommends $missing >/dev/null
fi
# The key HKLM\Software\Microsoft\Windows\CurrentVersion, which every Windows has and 004's licence check
# opens (Module1.GetWindowsKey), in Mono's registry; no ProductId is written in it.
mkdir -p /etc/mono/registry/LocalMachine/software/microsoft/windows/currentversion
