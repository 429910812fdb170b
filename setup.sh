#!/usr/bin/env bash
# Prepara una macchina Debian (da root) per compilare, avviare e provare F24.
# Si puo' rilanciare: installa i pacchetti, avvia MariaDB e CUPS, crea il database E2000
# dallo schema src/db/E2000.sql, l'origine dati ODBC E2000 e la coda di stampa PDF predefinita.
set -euo pipefail
cd "$(dirname "$0")"

export DEBIAN_FRONTEND=noninteractive
pkgs="mono-complete xvfb xauth mariadb-server unixodbc odbc-mariadb cups printer-driver-cups-pdf"
if ! dpkg -s $pkgs >/dev/null 2>&1; then
  apt-get update
  apt-get install -y --no-install-recommends $pkgs
fi

service mariadb start
service cups start

mariadb -e "CREATE DATABASE IF NOT EXISTS E2000"
mariadb E2000 < src/db/E2000.sql

cat > /etc/odbc.ini <<'INI'
[E2000]
Description = Database E2000
Driver = MariaDB Unicode
Database = E2000
Socket = /run/mysqld/mysqld.sock
INI

for i in $(seq 1 30); do lpstat -r >/dev/null 2>&1 && break; sleep 1; done
lpadmin -p PDF -v cups-pdf:/ -E -P /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd
lpadmin -d PDF
