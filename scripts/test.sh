#!/usr/bin/env bash
# Builds the library, the stand-ins, the example site and the tests, then runs the tests under Mono
# with MariaDB, the SQL Server stand-in and the example site started. Arguments go to the xunit
# console runner (e.g. -class NAME).
set -eu
root=$(cd "$(dirname "$0")/.." && pwd)
cd "$root"
[ -d stubs/SqlServerStandIn ] && dotnet build stubs/SqlServerStandIn -c Release -nologo -v q
dotnet build example -nologo -v q
dotnet build tests -c Release -nologo -v q
runner=$(ls "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net452/xunit.console.exe)
cd tests/bin/Release/net48
exec bash "$root/scripts/with-database.sh" bash "$root/scripts/with-site.sh" \
  mono "$runner" FenlaRenCore.Tests.dll -parallel none "$@"
