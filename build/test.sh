#!/usr/bin/env bash
# Builds CyneVia.sln and runs every test project's assembly found under tests/: the Mono-side ones
# (net48) with xunit.runner.console under mono (under xvfb-run when it is there), the net10.0 ones
# with dotnet test. The last line is 'N passed, N failed'; the exit code is non-zero on a build
# error or a failed test.
set -u
cd "$(dirname "$0")/.."
export MONO_IOMAP="${MONO_IOMAP:-all}" DOTNET_NOLOGO=1 DOTNET_CLI_TELEMETRY_OPTOUT=1
# A native crash exits at once with its stacks (Mono's crash dumper otherwise can hang until the timeout).
export MONO_DEBUG="${MONO_DEBUG:-no-gdb-backtrace}"
results="$PWD/tests/TestResults"
rm -rf "$results"; mkdir -p "$results"

dotnet build CyneVia.sln -nologo -v minimal -clp:ErrorsOnly || { echo "build failed"; exit 1; }

packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
# Xvfb resets when its last client disconnects and drops a connection made meanwhile; Mono's Windows Forms opens the
# display twice when it starts, so without -noreset its second connection is sometimes refused ("Could not open display").
display=(); command -v xvfb-run >/dev/null && display=(xvfb-run -a -s "-screen 0 1280x1024x24 -noreset")
passed=0 failed=0
attr() { sed -n "s/.* $1=\"\([0-9]*\)\".*/\1/p" <<<"$2"; }

# One assembly per folder under tests/, named after the folder; a runtimeconfig beside it marks
# a .NET (net10.0) test assembly.
for dir in tests/*/; do
    name=$(basename "$dir")
    assembly="$dir/bin/Debug/$name.dll"
    [ -f "$assembly" ] || { ls "$dir"*.??proj >/dev/null 2>&1 && echo "$name: not built (not in CyneVia.sln)"; continue; }
    if [ -f "$dir/bin/Debug/$name.runtimeconfig.json" ]; then
        timeout 1200 dotnet test "$assembly" --logger "trx;LogFileName=$results/$name.trx"
        counters=$(grep -o '<Counters [^>]*' "$results/$name.trx" 2>/dev/null)
        p=$(attr passed "$counters"); f=$(attr failed "$counters")
    else
        # Rarely, libgdiplus's native memory is found damaged and Mono aborts (a signal, no results), or Mono's timer
        # thread, aborted while the runner unloads the tests' domain, throws after the tests finished (no results): such
        # an assembly is run once more. A failed test or a time-out is never run again.
        for try in 1 2; do
            timeout 1200 "${display[@]}" mono "$runner" "$assembly" -noshadow -xml "$results/$name.xml"; rc=$?
            [ -f "$results/$name.xml" ] || [ "$rc" -eq 124 ] || [ "$try" -eq 2 ] && break
            echo "$name: mono ended without results (exit $rc); running it once more"
        done
        counters=$(grep -o '<assembly [^>]*' "$results/$name.xml" 2>/dev/null)
        p=$(attr passed "$counters"); e=$(attr errors "$counters"); f=$(( $(attr failed "$counters") + ${e:-0} ))
    fi
    # A runner that ended without results counts as one failure.
    [ -n "${p:-}" ] || { p=0; f=1; echo "$name: no results"; }
    passed=$((passed + p)); failed=$((failed + f))
done

echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ] && [ "$passed" -gt 0 ]
