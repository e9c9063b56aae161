#!/usr/bin/env bash
# Builds and starts the REST service (011_CalneZo) in the foreground. Its settings are the
# registry values shipped in 011_CalneZo/settings/registry (Mono keeps HKLM in files: they are
# copied to .data/registry, which MONO_REGISTRY_PATH points at).
set -eu
cd "$(dirname "$0")"
. db/db.env
export MONO_IOMAP=all MONO_REGISTRY_PATH="$PWD/.data/registry"
dotnet build 011_CalneZo/src/CalneZo.csproj -nologo -v q -clp:ErrorsOnly
mkdir -p .data && rm -rf .data/registry && cp -r 011_CalneZo/settings/registry .data/registry
[ -x scripts/db.sh ] && scripts/db.sh start
exec mono 011_CalneZo/src/bin/Debug/net48/CalneZo.exe
