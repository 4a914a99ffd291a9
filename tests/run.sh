#!/usr/bin/env bash
# Builds every project of the solution, then runs every xunit test assembly under Mono.
set -euo pipefail
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
dotnet build Backend.sln -nologo -v q -clp:NoSummary
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
mkdir -p tests/results
status=0
for proj in tests/*/*.*proj; do
  name=$(basename "${proj%.*}")
  dll=$(dirname "$proj")/bin/Debug/net48/$name.dll
  grep -qE '<Fact|\[Fact|<Theory|\[Theory' -r "$(dirname "$proj")" --include=*.cs --include=*.vb || { echo "$name: no tests yet"; continue; }
  echo "== $name"
  timeout 900 mono "$runner" "$dll" -noappdomain -parallel none -xml "tests/results/$name.xml" || status=1
done
python3 - <<'PY'
import glob, xml.etree.ElementTree as ET
p = f = s = 0
for x in glob.glob('tests/results/*.xml'):
    for a in ET.parse(x).getroot().iter('assembly'):
        p += int(a.get('passed', 0)); f += int(a.get('failed', 0)); s += int(a.get('skipped', 0))
print(f"{p} passed, {f} failed, {s} skipped")
PY
exit $status
