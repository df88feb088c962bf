#!/usr/bin/env bash
# Builds CrmSynch.sln and runs every test project under tests/ with the xunit console runner under
# Mono and Xvfb. The last line printed is "N passed, N failed" (all assemblies added up); the exit
# status is non-zero when the build fails or a test fails.
set -u
cd "$(dirname "$0")/.." || exit 1

export MONO_IOMAP=all
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"

if ! dotnet build CrmSynch.sln -nologo; then
  echo "build failed"
  echo "0 passed, 0 failed"
  exit 1
fi

# One assembly per test project: tests/<dir>/bin/**/<ProjectName>.dll, the newest if several.
dlls=()
for proj in tests/*/*.csproj tests/*/*.vbproj; do
  [ -f "$proj" ] || continue
  name=$(basename "${proj%.*}")
  dll=$(find "$(dirname "$proj")/bin" -name "$name.dll" -printf '%T@ %p\n' 2>/dev/null | sort -rn | head -n 1 | cut -d' ' -f2-)
  [ -n "$dll" ] && dlls+=("$dll") || echo "no assembly built for $proj"
done
if [ ${#dlls[@]} -eq 0 ] || [ ! -f "$runner" ]; then
  echo "nothing to run (runner: $runner)"
  echo "0 passed, 0 failed"
  exit 1
fi

out=$(mktemp -d)
trap 'rm -rf "$out"' EXIT
# One runner process per assembly: the add-in's tests keep a UI thread and the CRM replacement for
# their whole run. Forms share one display and the globals: nothing runs in parallel. A hang ends
# as a failure.
status=0
for dll in "${dlls[@]}"; do
  timeout 1500 xvfb-run -a mono "$runner" "$dll" -parallel none -noshadow -nocolor -xml "$out/$(basename "$dll").xml" || status=1
done

# Totals from the <assembly ... passed= failed= errors=> elements of the runner's XML.
sum() {
  cat "$out"/*.xml 2>/dev/null | grep -o '<assembly [^>]*>' 2>/dev/null | grep -o " $1=\"[0-9]*\"" | tr -dc '0-9\n' |
    awk '{ s += $1 } END { print s + 0 }'
}
passed=$(sum passed)
failed=$(( $(sum failed) + $(sum errors) ))
echo "$passed passed, $failed failed"
[ "$status" -eq 0 ] && [ "$failed" -eq 0 ] && [ "$passed" -gt 0 ]
