#!/bin/bash
# Builds everything: the stand-ins in stubs/, the library and the site (output in 002_VelroLor/src/bin/).
# A lock keeps two builds from running at once.
set -e
cd "$(dirname "$0")"
exec 9>/tmp/velrolor-build.lock
flock 9
for p in stubs/SqlServer/SqlServer.vbproj stubs/SmsGateway/SmsGateway.vbproj 002_VelroLor/src/VelroLor.vbproj; do
  if [ -f "$p" ]; then dotnet build "$p" -nologo -v q -clp:ErrorsOnly "$@"; fi
done
