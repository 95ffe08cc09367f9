#!/usr/bin/env bash
# bash run.sh test        installs what is missing (Mono, MariaDB), builds every project, runs the tests
# bash run.sh start [id]  starts the program with MariaDB, db/schema.sql and the SQL Server stand-in;
#                         with a request id it processes that request alone and exits
set -e
cd "$(dirname "$0")"
SUDO=$([ "$(id -u)" = 0 ] || echo sudo)
PORT=11433

if ! command -v mono >/dev/null || [ ! -x /usr/sbin/mariadbd ]; then
  $SUDO apt-get update
  $SUDO env DEBIAN_FRONTEND=noninteractive apt-get install -y mono-devel mariadb-server
fi
if [ "$1" = test ]; then dotnet build -nologo -v q tests; else dotnet build -nologo -v q src; dotnet build -nologo -v q stubs/SqlServer; fi

# MariaDB with the schema loaded, then the SQL Server stand-in in front of it.
pgrep -x mariadbd >/dev/null || $SUDO service mariadb start
$SUDO mysql -e "CREATE DATABASE IF NOT EXISTS backend; CREATE USER IF NOT EXISTS 'backend'@'%' IDENTIFIED BY 'backend'; GRANT ALL ON backend.* TO 'backend'@'%';"
$SUDO mysql backend < db/schema.sql
if ! (echo > /dev/tcp/127.0.0.1/$PORT) 2>/dev/null; then
  nohup mono stubs/SqlServer/bin/Debug/net48/SqlServerStandIn.exe $PORT "Server=127.0.0.1;Port=3306;Database=backend;User ID=backend;Password=backend" > stubs/SqlServer/bin/standin.log 2>&1 &
  until (echo > /dev/tcp/127.0.0.1/$PORT) 2>/dev/null; do sleep 0.2; done
fi

if [ "$1" = test ]; then
  RUNNER=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
  set +e
  mono "$RUNNER" tests/bin/Debug/net48/tests.dll -noshadow -parallel none | tee tests/bin/xunit.log
  rc=${PIPESTATUS[0]}
  sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/echo $((\1-\2-\3-\4)) passed, $((\2+\3)) failed/p' tests/bin/xunit.log | sh
  exit $rc
fi
shift
cd src/bin/Debug/net48 && exec mono ProcessRequest.exe "$@"
