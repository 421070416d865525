#!/bin/bash
# Creates the FTP user myftpcloud (password myftpcloud) with its server folder /srv/myftpcloud
# and starts vsftpd in the background on 127.0.0.1:2121.
set -e
id myftpcloud >/dev/null 2>&1 || useradd -d /srv/myftpcloud -s /bin/bash myftpcloud
echo myftpcloud:myftpcloud | chpasswd
mkdir -p /srv/myftpcloud /var/run/vsftpd/empty
chown myftpcloud /srv/myftpcloud
pkill -x vsftpd || true
vsftpd "$(dirname "$0")/vsftpd.conf"
