#!/usr/bin/env bash
# Installs what the build and the tests need (Debian: mono-complete, xvfb), builds the solution
# and runs every xunit test project under Mono. Ends with the line "N passed, N failed".
set -uo pipefail
cd "$(dirname "$0")/.."
if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete xvfb xauth >/dev/null
fi
export MONO_IOMAP=all
status=0
dotnet build FSCANT3.sln -nologo -v q -clp:ErrorsOnly || { echo "build failed"; echo "0 passed, 1 failed"; exit 1; }
# 016's install package (application\ and user\ beside RenroLia.exe) from the program folder
dotnet msbuild 016_RenroLia/src/RenroLia.vbproj -t:MakeInstallPackage -nologo -v:q -clp:ErrorsOnly || status=1
runner=$(ls ~/.nuget/packages/xunit.runner.console/*/tools/net48/xunit.console.exe | tail -1)
mkdir -p bin/test-results
rm -f bin/test-results/*.xml
for proj in $(dotnet sln FSCANT3.sln list | grep "^tests/"); do
  name=$(basename "$proj" .vbproj)
  dll=$(dirname "$proj")/bin/Debug/net48/$name.dll
  echo "== $name"
  timeout 600 xvfb-run -a mono "$runner" "$dll" -noshadow -xml "bin/test-results/$name.xml" || status=1
  [ -f "bin/test-results/$name.xml" ] || { echo "<assemblies><assembly name=\"$name\" passed=\"0\" failed=\"1\"/></assemblies>" > "bin/test-results/$name.xml"; status=1; }
done
python3 - <<'PY'
import glob, xml.etree.ElementTree as ET
p = f = 0
for x in glob.glob("bin/test-results/*.xml"):
    for a in ET.parse(x).getroot().iter("assembly"):
        p += int(a.get("passed", 0)); f += int(a.get("failed", 0)) + int(a.get("errors", 0) or 0)
print(f"{p} passed, {f} failed")
PY
exit $status
