#!/usr/bin/env bash
# Builds the three parts, the stand-ins and the tests.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build IxmeRa.slnx -nologo -v q
