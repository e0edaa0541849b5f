#!/usr/bin/env bash
# Builds the program and starts it under Mono in run/, the folder that holds its ports and registry.
set -e
cd "$(dirname "$0")"
dotnet build src -nologo -v q
mkdir -p run
cd run
MONO_REGISTRY_PATH="$PWD/registry" mono ../src/bin/Debug/net48/MyHuaweiModemTerminal.exe
