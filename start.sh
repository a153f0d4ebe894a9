#!/usr/bin/env bash
# Builds if needed, makes sure the registry has the Uninstall key that every Windows has, starts the
# download server stand-in (stubs/) on 127.0.0.1:${PORT:-8765} and runs the installer helper under Mono
# through it, in a fresh working folder (downloads land there, and the stand-in's certificate is trusted there
# as XDG_CONFIG_HOME); the server stops when the program ends.
set -e
root=$(cd "$(dirname "$0")" && pwd)
for project in src/easytranscriptInstaller stubs/stubs; do dotnet build -nologo -v q "$root/$project.vbproj" >/dev/null; done
mkdir -p "${MONO_REGISTRY_PATH:-/etc/mono/registry}/LocalMachine/software/microsoft/windows/currentversion/uninstall"
cd "$(mktemp -d)"
export XDG_CONFIG_HOME=$PWD
mono "$root/stubs/bin/Debug/net48/stubs.exe" "${PORT:-8765}" &
trap "kill $!" EXIT
http_proxy=http://127.0.0.1:${PORT:-8765} mono "$root/src/bin/Debug/net48/easytranscriptInstaller.exe"
