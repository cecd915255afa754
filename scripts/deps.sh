#!/usr/bin/env bash
# Installs the Debian packages that the build, the tests and the program need, where missing.
set -e
missing=""
for p in mono-devel libmono-system-web-services4.0-cil libmono-system-windows-forms4.0-cil libgdiplus xvfb xauth; do
  dpkg -s "$p" >/dev/null 2>&1 || missing="$missing $p"
done
if [ -n "$missing" ]; then
  sudo=""; [ "$(id -u)" = 0 ] || sudo=sudo
  $sudo apt-get update -qq
  DEBIAN_FRONTEND=noninteractive $sudo apt-get install -y -qq $missing
fi
