#!/usr/bin/env bash
# Brings up what ValvaTra needs on this machine: MariaDB with the Master and codes databases
# (a sample installation on first start), the FTP stand-in with the sample update packages,
# and the Windows install's layout: the program in /C/Rentazo, its settings, and /C: -> /C.
set -e
cd "$(dirname "$0")"
mariadb-admin ping >/dev/null 2>&1 || service mariadb start >/dev/null
if ! mariadb -e "USE codes" 2>/dev/null; then
    mariadb < src/schema.sql
    mariadb < stubs/ftp/sample.sql
fi
mkdir -p /srv/valvatra-ftp /C/Rentazo/UPDATEs /C/Rentazo/Images
for package in stubs/ftp/UPDATE_*/; do
    (cd "$package" && /usr/bin/python3 -m zipfile -c "/srv/valvatra-ftp/$(basename "$package").ZIP" *)
done
if ! pgrep -f stubs/ftpserver.py >/dev/null; then
    setsid /usr/bin/python3 stubs/ftpserver.py /srv/valvatra-ftp >/tmp/valvatra-ftp.log 2>&1 < /dev/null &
fi
ln -sfn /C /C:
cp -n src/system.txt src/sqlip.txt /C/Rentazo/
