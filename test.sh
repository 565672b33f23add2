#!/usr/bin/env bash
# Builds everything and runs the tests under Mono against the MariaDB database tcma, on a display
# of Xvfb. Installs and starts what is missing; prints "N passed, N failed"; fails when a test fails.
set -eu
cd "$(dirname "$0")"

missing=""
for package in mono-devel xvfb mariadb-server; do
  dpkg -s "$package" >/dev/null 2>&1 || missing="$missing $package"
done
if [ -n "$missing" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing >/dev/null
fi
mariadb-admin ping >/dev/null 2>&1 || service mariadb start >/dev/null
pgrep -x Xvfb >/dev/null || { Xvfb :99 -screen 0 1280x1024x24 >/dev/null 2>&1 & sleep 2; }
export DISPLAY=:99

# The schema and the account that the tests' and the example's .config files name.
mariadb -uroot < src/tcma.sql
mariadb -uroot -e "CREATE USER IF NOT EXISTS 'tcma'@'localhost' IDENTIFIED BY 'tcma'; GRANT ALL ON tcma.* TO 'tcma'@'localhost';"

dotnet build DLL_Registration.slnx -nologo -v q
packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
runner="$packages/nunit.consolerunner/3.16.3/tools/nunit3-console.exe"
set +e
mono "$runner" tests/bin/Debug/net48/Tests.dll --noresult | tee tests/bin/run.log
rc=${PIPESTATUS[0]}
set -e
sed -n 's/.*Test Count: [0-9]*, Passed: \([0-9]*\), Failed: \([0-9]*\),.*/\1 passed, \2 failed/p' tests/bin/run.log
exit "$rc"
