#!/usr/bin/env bash
# Builds the library, the stand-ins in stubs/, the example and the tests.
set -euo pipefail
cd "$(dirname "$0")/.."
for p in src/ValreVex.vbproj stubs/SqlServer/SqlServer.vbproj stubs/Pac/Pac.vbproj example/Example.vbproj tests/ValreVex.Tests.vbproj; do
  dotnet build "$p" -nologo -v quiet -clp:"ErrorsOnly;NoSummary"
done
