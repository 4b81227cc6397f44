#!/bin/bash
# Builds and starts the site (start.sh), runs the tests in tests/ against it, then stops what it started.
cd "$(dirname "$0")"
./start.sh || { ./start.sh stop; exit 1; }
dotnet test tests/VelroLor.Tests.vbproj -nologo
rc=$?
./start.sh stop
exit $rc
