#!/bin/bash
# Starts the local MariaDB that stands in for the company's MySQL server, and makes it accept the
# program's default connection (127.0.0.1:3306, root / CHANGE_ME) besides root's socket login.
set -e
service mariadb start >/dev/null 2>&1 || service mysql start >/dev/null
for i in $(seq 1 30); do mysqladmin ping >/dev/null 2>&1 && break; sleep 1; done
mysql -uroot -e "ALTER USER 'root'@'localhost' IDENTIFIED VIA mysql_native_password USING PASSWORD('CHANGE_ME') OR unix_socket; FLUSH PRIVILEGES;" 2>/dev/null \
  || mysql -uroot -pCHANGE_ME -e "SELECT 1" >/dev/null
# Under Mono, printing and print preview need a CUPS printer: a PDF printer stands in for the office's.
service cups start >/dev/null 2>&1 || pgrep cupsd >/dev/null || cupsd
for i in $(seq 1 15); do lpstat -r >/dev/null 2>&1 && break; sleep 1; done
lpstat -p PDF >/dev/null 2>&1 || lpadmin -p PDF -v cups-pdf:/ -m lsb/usr/cups-pdf/CUPS-PDF_opt.ppd -E 2>/dev/null
lpadmin -d PDF
