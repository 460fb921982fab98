#!/usr/bin/env bash
# Builds everything, starts the services the tests need, runs all tests and stops the services
# again (README's test command).
set -e
cd "$(dirname "$0")/.."
dotnet build

mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe 14330 &
trap 'kill $!' EXIT
for i in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/14330) 2>/dev/null && break; sleep 0.2; done

MONO_IOMAP=all dotnet test --no-build
