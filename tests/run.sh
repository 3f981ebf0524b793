#!/usr/bin/env bash
# Builds the whole solution and runs every test project: the portal's with dotnet test, the
# Visual Basic ones (net48) under Mono with the xunit console runner.
set -euo pipefail
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
dotnet build RequestManager.sln -nologo -v minimal
status=0
dotnet test tests/Portal.Tests --no-build -nologo || status=1
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
for project in tests/*/*.vbproj; do
    name="$(basename "$project" .vbproj)"
    mono "$runner" "$(dirname "$project")/bin/Debug/net48/$name.dll" -noshadow || status=1
done
exit $status
