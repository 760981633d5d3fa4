#!/usr/bin/env bash
# Restores and builds every project, then runs every test project under Mono (inside Xvfb).
# Mono runs with LD_PRELOAD set to the pseudo-terminal shim that the build makes (stubs/serial/ptyshim.c).
# The last line is "N passed, N failed"; the exit code is non-zero on any build or test failure.
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all
export ALSA_CONFIG_PATH="$PWD/stubs/sound/asound.conf"
dotnet build SynoLin.sln -nologo -v q -clp:ErrorsOnly || { echo "0 passed, 1 failed"; exit 1; }
runner="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
passed=0; failed=0; rc=0
mkdir -p tests/results
for dll in tests/*/bin/Debug/*.Tests.dll; do
  name=$(basename "$dll" .dll)
  [ "$name" = "$(basename "${dll%%/bin/*}")" ] || continue   # a test project's own assembly, not one it references
  timeout 1800 xvfb-run -a -s "-screen 0 1280x800x24" env LD_PRELOAD="$PWD/stubs/serial/bin/libptyshim.so" mono "$runner" "$dll" -noshadow -noappdomain -xml "tests/results/$name.xml" || rc=1
  read -r p f < <(python3 - "tests/results/$name.xml" <<'PY'
import sys, xml.etree.ElementTree as ET
try:
    a = ET.parse(sys.argv[1]).getroot().findall('assembly')
    print(sum(int(x.get('passed', 0)) for x in a), sum(int(x.get('failed', 0)) + int(x.get('errors', 0) or 0) for x in a))
except Exception:
    print(0, 1)
PY
)
  passed=$((passed + p)); failed=$((failed + f))
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ] && [ "$rc" -eq 0 ]
