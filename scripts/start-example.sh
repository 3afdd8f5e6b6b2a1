#!/usr/bin/env bash
# Builds the example site and starts it with MariaDB (schema and sample data) and the SQL Server
# stand-in; serves http://127.0.0.1:8080/Default.aspx until stopped with Ctrl-C.
set -eu
root=$(cd "$(dirname "$0")/.." && pwd)
cd "$root"
dotnet build stubs/SqlServerStandIn -c Release -nologo -v q
dotnet build example -nologo -v q
FENLAREN_SAMPLE_DATA=example/sample-data.sql exec bash scripts/with-database.sh bash scripts/with-site.sh \
  bash -c 'echo "Serving http://127.0.0.1:8080/Default.aspx (Ctrl-C stops)"; while :; do sleep 3600; done'
