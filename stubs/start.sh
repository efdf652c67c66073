#!/usr/bin/env bash
# Starts what the example and the tests need: MariaDB (Debian's mariadb-server, as root) with the
# stand-in's database and user, then the UDBW stand-in in the background, and waits until it answers.
# Logs: stubs/mariadb.log and stubs/udbw.log.
set -e
here=$(cd "$(dirname "$0")" && pwd)
url=${UDBW_URL:-http://127.0.0.1:5080/}
if ! mariadb-admin ping >/dev/null 2>&1; then
  service mariadb start >"$here/mariadb.log" 2>&1
fi
mariadb -e "CREATE DATABASE IF NOT EXISTS udbw;
  CREATE USER IF NOT EXISTS 'udbw'@'localhost' IDENTIFIED BY 'udbw'; GRANT ALL ON udbw.* TO 'udbw'@'localhost';"
if ! curl -s -o /dev/null -d '{}' "${url}UDBW/LoginToken"; then
  dotnet build -v q -nologo "$here/UdbwStub" >"$here/udbw.log" 2>&1
  UDBW_URL=$url nohup dotnet "$here/UdbwStub/bin/Debug/net10.0/UdbwStub.dll" >>"$here/udbw.log" 2>&1 </dev/null &
  for i in $(seq 60); do
    curl -s -o /dev/null -d '{}' "${url}UDBW/LoginToken" && exit 0
    sleep 1
  done
  echo "the UDBW stand-in did not answer; see $here/udbw.log" >&2
  exit 1
fi
