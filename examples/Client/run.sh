#!/usr/bin/env bash
# Starts the example client on a clean checkout: builds the solution, starts the SQL Server
# stand-in, then logs on with the OLE DB string given (or the default test login) under Xvfb.
set -euo pipefail
cd "$(dirname "$0")/../.."
dotnet build ConnectDealing.sln -nologo -v q >/dev/null
port=$(bash stubs/SqlServer/setup.sh)
cs="${1:-Provider=SQLOLEDB;Data Source=127.0.0.1;Initial Catalog=dealing;User ID=testuser;Password=Test123;Network Address=127.0.0.1,$port}"
cd examples/Client/bin/Debug
MONO_IOMAP=all xvfb-run -a mono Client.exe "$cs"
