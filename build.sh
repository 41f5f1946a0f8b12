#!/usr/bin/env bash
# Builds the three parts, the stand-ins and the tests, and lays out the web sites in out/.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build IxmeRa.slnx -nologo -v q
rm -rf out && mkdir -p out
dll() { cp "$1"/src/bin/Debug/net48/*.dll "$2"; }

# The Weather and Search controls' example
mkdir -p out/weather/bin
cp -r 003_IxmeRaWeather/example/. 003_IxmeRaWeather/web/. out/weather/
dll 003_IxmeRaWeather out/weather/bin
