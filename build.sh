#!/usr/bin/env bash
# Builds the three parts, the stand-ins and the tests, and lays out the web sites in out/.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build IxmeRa.slnx -nologo -v q -clp:ErrorsOnly
rm -rf out/weather out/portal out/helpers
dll() { cp "$1"/src/bin/Debug/net48/*.dll "$2"; }

# The Weather and Search controls' example
mkdir -p out/weather/bin
cp -r IxmeRaWeather/example/. IxmeRaWeather/web/. out/weather/
dll IxmeRaWeather out/weather/bin

# The stand-in portal with the DNN module in DesktopModules
mkdir -p out/portal/bin out/portal/DesktopModules/IxmeRaWeather
cp -r stubs/DotNetNuke/Portal/. out/portal/
cp -r IxmeRaDNNWeather/web/. IxmeRaWeather/web/. out/portal/DesktopModules/IxmeRaWeather/
dll IxmeRaDNNWeather out/portal/bin

# The helper library's example, with the advapi32 stand-in beside the library
mkdir -p out/helpers/bin out/helpers/XmlData
cp IxmeRaControlsHelpers/example/Default.aspx IxmeRaControlsHelpers/example/web.config out/helpers/
cp IxmeRaWeather/web/XmlData/en-US.xml out/helpers/XmlData/
cp IxmeRaControlsHelpers/example/bin/Debug/net48/*.dll stubs/advapi32/IxmeRaControlsHelpers.dll.config out/helpers/bin/
gcc -shared -fPIC -o out/helpers/bin/libadvapi32.so stubs/advapi32/advapi32.c
