#!/usr/bin/env bash
# Installs what is needed, builds both programs and runs both test suites.
set -euo pipefail
cd "$(dirname "$0")"

need=()
for p in mono-devel libmono-system-windows-forms4.0-cil libmono-sqlite4.0-cil xvfb xauth; do
  dpkg -s "$p" >/dev/null 2>&1 || need+=("$p")
done
if [ ${#need[@]} -gt 0 ]; then
  apt-get update -q
  DEBIAN_FRONTEND=noninteractive apt-get install -y -q "${need[@]}"
fi

if [ -z "${DISPLAY:-}" ]; then
  # Xvfb picks a free display and writes its number once it is ready.
  exec 3< <(Xvfb -displayfd 1 -screen 0 1024x768x24 2>/dev/null)
  xvfb=$!
  read -r -u 3 n
  trap 'kill $xvfb 2>/dev/null || true' EXIT
  export DISPLAY=":$n"
fi
export MONO_IOMAP=all

# Tägliche Aufgaben (Visual Basic, Windows Forms, net48 under Mono)
dotnet build src/App.vbproj -nologo -v q
dotnet build tests/App.Tests/App.Tests.vbproj -nologo -v q
mono "$HOME/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" \
  tests/App.Tests/bin/Debug/net48/App.Tests.dll -noshadow -parallel none

# PSST! Aufgabenverwaltung (C#, WPF: builds here; its WPF-free code is tested)
dotnet build src/Aufgaben.csproj -nologo -v q
dotnet test tests/Aufgaben.Tests/Aufgaben.Tests.csproj -nologo -v q
