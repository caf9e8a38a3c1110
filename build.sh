#!/bin/bash
# Builds every part and runs every test. Needs the .NET SDK, Mono and Xvfb (see README.md).
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all TEMP="${TEMP:-/tmp}"
XUNIT="$HOME/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"

dotnet build src/App.vbproj
dotnet build tests/App.Tests/App.Tests.vbproj
dotnet build tests/MainForm.Tests/MainForm.Tests.vbproj
dotnet build src/Core/Core.csproj
dotnet build examples/HostExample/HostExample.csproj
dotnet build src/MenuMod/MenuMod.csproj
dotnet build examples/MenuModExample/MenuModExample.csproj
dotnet build src/Workshop/Workshop.csproj
dotnet build tests/Workshop.Tests/Workshop.Tests.csproj

# The VB tests write the registry, which Mono keeps under $HOME/.mono/registry and $MONO_REGISTRY_PATH (else
# /etc/mono/registry): their runs get a HOME and registry of their own, removed when this script ends.
VBHOME="$(mktemp -d)"
trap 'rm -rf "$VBHOME"' EXIT
VB=(env HOME="$VBHOME" MONO_REGISTRY_PATH="$VBHOME/registry")
"${VB[@]}" xvfb-run -a mono "$XUNIT" tests/App.Tests/bin/Debug/net48/App.Tests.dll -noshadow
"${VB[@]}" xvfb-run -a mono "$XUNIT" tests/MainForm.Tests/bin/Debug/net48/MainForm.Tests.dll -noshadow
xvfb-run -a mono "$XUNIT" tests/Workshop.Tests/bin/Debug/net48/Workshop.Tests.dll -noshadow
dotnet test tests/Core.Tests/Core.Tests.csproj
dotnet test tests/Page.Tests/Page.Tests.csproj
dotnet test tests/Adapters.Tests/Adapters.Tests.csproj
dotnet test tests/MenuMod.Tests/MenuMod.Tests.csproj
