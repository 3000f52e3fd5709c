#!/usr/bin/env bash
# Builds iProject and its tests, starts PostgreSQL, the SQL Server stand-in and the site on a fresh
# database (start.sh --fresh), runs every test under Mono with xunit's console runner, then stops the site.
set -euo pipefail
cd "$(dirname "$0")"
bash start.sh --fresh
trap 'bash start.sh --stop' EXIT
PGPASSWORD=iproject psql -h 127.0.0.1 -U iproject -v ON_ERROR_STOP=1 -q -d "${PGDB:-iproject}" -f tests/fixture.sql
dotnet build tests/iProject.Tests.vbproj -nologo -v q -clp:ErrorsOnly
PKGS=$(dotnet nuget locals global-packages --list | sed 's/^[^:]*: *//')
set +e
MONO_IOMAP=all mono "$PKGS/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" \
  tests/bin/Debug/net48/iProject.Tests.dll -parallel none -noshadow -xml .run/tests.xml "$@"
rc=$?
set -e
python3 - <<'PY'
import xml.etree.ElementTree as ET
a = ET.parse('.run/tests.xml').getroot().find('assembly')
print(f"Tests: {a.get('passed')} passed, {int(a.get('failed')) + int(a.get('errors', 0))} failed, {a.get('skipped')} skipped")
PY
exit $rc
