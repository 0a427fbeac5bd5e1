#!/usr/bin/env bash
# Builds the program and its tests, and runs the tests (they start the program on a database of their own).
# Ends with a line "N passed, N failed".
set -u
top=$(cd "$(dirname "$0")" && pwd)
cd "$top"
dotnet build src/ezWebReports.vbproj -nologo -v q -clp:"ErrorsOnly;NoSummary" || exit 1
dotnet build tests/ezWebReports.Tests.vbproj -nologo -v q -clp:"ErrorsOnly;NoSummary" || exit 1
# the tests reach MariaDB before they start the program
mysqladmin -uroot status >/dev/null 2>&1 || service mariadb start >/dev/null
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
rm -f tests/bin/results.xml
timeout 1800 mono "$runner" tests/bin/Debug/net48/ezWebReports.Tests.dll -noshadow -noappdomain -xml tests/bin/results.xml "$@"
[ -f tests/bin/results.xml ] || { echo "0 passed, 1 failed"; exit 1; }
total=$(grep -o '<assembly [^>]*' tests/bin/results.xml | grep -o ' total="[0-9]*"' | grep -o '[0-9]*')
failed=$(grep -o '<assembly [^>]*' tests/bin/results.xml | grep -o ' failed="[0-9]*"' | grep -o '[0-9]*')
errors=$(grep -o '<assembly [^>]*' tests/bin/results.xml | grep -o ' errors="[0-9]*"' | grep -o '[0-9]*')
skipped=$(grep -o '<assembly [^>]*' tests/bin/results.xml | grep -o ' skipped="[0-9]*"' | grep -o '[0-9]*')
echo "$((total - failed - skipped)) passed, $((failed + errors)) failed"
[ "$total" -gt 0 ] && [ $((failed + errors)) -eq 0 ]
