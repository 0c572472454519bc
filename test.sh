#!/usr/bin/env bash
# Builds the plug-in, the AutoCAD stand-in and libkernel32.so into bin/, then runs the tests under Mono.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build tests/PELROTOR.Tests.vbproj -nologo -v q "-clp:ErrorsOnly;NoSummary"
export MONO_IOMAP=all
runner=$(ls -d "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/nunit.consolerunner/3.22.0/tools/nunit3-console.exe)
xvfb-run -a mono "$runner" --inprocess bin/PELROTOR.Tests.dll
