#!/bin/bash
# Installs from Debian what MyFTPCloud Connection, its FTP server and its tests need.
set -e
apt-get update
DEBIAN_FRONTEND=noninteractive apt-get install -y mono-runtime libmono-system-windows-forms4.0-cil \
    libmono-i18n4.0-all mono-devel xvfb xauth vsftpd
