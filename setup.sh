#!/usr/bin/env bash
# Installs and starts what the library, its tests and its example need (run as root; safe to run again).
set -e
export DEBIAN_FRONTEND=noninteractive
apt-get update -q
apt-get install -y -q mono-complete unixodbc odbc-postgresql odbc-mariadb postgresql mariadb-server xvfb

# The servers, each with the database meteo and the user meteo (password meteo) on localhost.
service postgresql start
service mariadb start
su postgres -c "psql -tAc \"select 1 from pg_roles where rolname='meteo'\"" | grep -q 1 ||
  su postgres -c "psql -c \"create user meteo with password 'meteo'\""
su postgres -c "psql -tAc \"select 1 from pg_database where datname='meteo'\"" | grep -q 1 ||
  su postgres -c "createdb -O meteo meteo"
mariadb -e "create database if not exists meteo; create user if not exists 'meteo'@'localhost' identified by 'meteo'; grant all on meteo.* to 'meteo'@'localhost';"

# Connexion_DB takes its MySQL connection-string form for a driver whose name starts with "My".
printf '[MySQL ODBC Driver]\nDriver=libmaodbc.so\n' | odbcinst -i -d -r
# The data source of the DSN form (I_type_acces = True, I_DSN = "meteo").
printf '[meteo]\nDriver=PostgreSQL Unicode\nServername=localhost\nPort=5432\nDatabase=meteo\n' | odbcinst -i -s -l -r
