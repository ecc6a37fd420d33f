#!/usr/bin/env bash
# Starts the stand-ins in the background, skipping one that already runs: the web stand-in (push API and portal,
# WebStub.vb) on 127.0.0.1:8085, and Debian's pyftpdlib, a real FTP server, on 127.0.0.1:21 with the user and
# password that the App.config files name. Installs Mono and pyftpdlib first where the machine lacks them.
set -e
cd "$(dirname "$0")"
if ! dpkg -s mono-complete python3-pyftpdlib > /dev/null 2>&1; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y mono-complete python3-pyftpdlib
fi
up() { (exec 3<> "/dev/tcp/127.0.0.1/$1") 2> /dev/null; }
if ! up 8085; then
  dotnet build WebStub.vbproj
  nohup mono bin/Debug/net48/WebStub.exe >> web.log 2>&1 &
fi
if ! up 21; then
  mkdir -p ftproot/httpdocs/tally/whatsapp/Files
  nohup /usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p 21 -w -d ftproot -u '<FTP_USER>' -P '<FTP_PASSWORD>' >> ftp.log 2>&1 &
fi
for i in $(seq 100); do up 8085 && up 21 && exit 0; sleep 0.2; done
echo "the stand-ins did not start" >&2
exit 1
