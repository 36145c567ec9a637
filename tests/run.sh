#!/usr/bin/env bash
# Builds the program, its tests and the Windows stand-in, then runs the tests under Mono and Xvfb
# on a registry of their own.
set -u
cd "$(dirname "$0")/.."
dotnet build tests/WindowexeAllViewer.Tests.vbproj -nologo -v q || exit 1
runner=$(ls "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
work=$(mktemp -d)
mkdir -p "$work/registry" "$work/home"
MONO_REGISTRY_PATH="$work/registry" HOME="$work/home" MONO_IOMAP=all \
  xvfb-run -a mono "$runner" tests/bin/Debug/net48/WindowexeAllViewer.Tests.dll -parallel none -noappdomain | tee "$work/out"
rc=${PIPESTATUS[0]}
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$work/out" |
  while read -r total errors failed skipped; do echo "$((total - failed - skipped)) passed, $((failed + errors)) failed"; done
rm -rf "$work"
exit "$rc"
