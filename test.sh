#!/usr/bin/env bash
# Construye src/, stubs/ y tests/ y pasa todas las pruebas.
set -euo pipefail
cd "$(dirname "$0")"
dotnet test tests
