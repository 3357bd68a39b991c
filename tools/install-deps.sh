#!/usr/bin/env bash
# Installs what the programs need to build, run and be tested: Debian's Mono with Windows Forms and
# SQLite, shapelib, Xvfb, the sqlite3 shell (for the template warehouse) and a PDF viewer for Help.pdf.
set -e
export DEBIAN_FRONTEND=noninteractive
apt-get update -qq
apt-get install -y -qq mono-devel libmono-system-windows-forms4.0-cil libmono-sqlite4.0-cil libshp2 \
    xvfb xauth sqlite3 xdg-utils mupdf >/dev/null
