#!/usr/bin/env bash
# Builds the program and its tests, starts the hosts, runs the tests with NUnit's console
# runner under Xvfb and Mono, and prints NUnit's counts as its last line: "N passed, N failed".
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build src/AppFileSync.vbproj -nologo -v q "-clp:ErrorsOnly;NoSummary"
dotnet build tests/AppFileSync.Tests.vbproj -nologo -v q "-clp:ErrorsOnly;NoSummary"

# Hosts. The WebDAV host is stopped again afterwards if this script started it.
if ! bash scripts/webdav-host.sh status >/dev/null; then
  trap 'bash scripts/webdav-host.sh stop' EXIT
fi
bash scripts/webdav-host.sh start
if [ -f scripts/odbc-host.sh ]; then bash scripts/odbc-host.sh; fi

# Where the tests find the WebDAV host (the program's server settings point there).
export APPFILESYNC_DAV_URL="http://127.0.0.1:${APPFILESYNC_DAV_PORT:-18080}"
export APPFILESYNC_DAV_USER=davuser APPFILESYNC_DAV_PASSWORD=davpass
export APPFILESYNC_DAV_DATA="$PWD/.hosts/webdav/data"
export MONO_IOMAP=all PATH="$PWD/stubs/shell:$PATH"

packages="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')"
runner="$packages/nunit.consolerunner/3.16.3/tools/nunit3-console.exe"
result="$PWD/tests/bin/TestResult.xml"
rm -f "$result"
rc=0
xvfb-run -a mono "$runner" tests/bin/Debug/net48/AppFileSync.Tests.dll --noheader --skipnontestassemblies \
  --work="$PWD/tests/bin" --result="$result" || rc=$?
[ -f "$result" ] || { echo "NUnit wrote no result (exit code $rc)" >&2; exit 1; }
count() { grep -o '<test-run [^>]*>' "$result" | grep -o " $1=\"[0-9]*\"" | tr -dc 0-9; }
passed="$(count passed)" failed="$(count failed)"
echo "$passed passed, $failed failed"
[ "$rc" = 0 ] && [ "$failed" = 0 ]
