#!/usr/bin/env bash
# Installs what the site needs on Debian: Mono, its FastCGI host, nginx and the SMTP server.
set -eu
apt-get update
DEBIAN_FRONTEND=noninteractive apt-get install -y --no-install-recommends \
  mono-complete mono-fastcgi-server4 nginx-light python3-aiosmtpd curl
