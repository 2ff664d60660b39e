#!/usr/bin/env bash
# Installs what the machine lacks (Mono, Xvfb, openbox) from Debian's packages.
set -e
need=""
command -v mono >/dev/null 2>&1 || need="$need mono-complete"
command -v Xvfb >/dev/null 2>&1 || need="$need xvfb"
command -v openbox >/dev/null 2>&1 || need="$need openbox"
command -v pgrep >/dev/null 2>&1 || need="$need procps"
if [ -n "$need" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null
fi
