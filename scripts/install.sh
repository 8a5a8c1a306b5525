#!/bin/bash
# Installs the Debian packages every part needs (run once, as root).
set -e
export DEBIAN_FRONTEND=noninteractive
apt-get update -qq
apt-get install -y -qq mono-complete slapd ldap-utils libgdiplus postgresql-15 postgresql-15-orafce \
  nginx-light mono-fastcgi-server4 python3-pyftpdlib >/dev/null
