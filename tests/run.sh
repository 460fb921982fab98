#!/usr/bin/env bash
# Builds everything and runs all tests (README's test command).
set -e
cd "$(dirname "$0")/.."
dotnet build
MONO_IOMAP=all dotnet test --no-build
