#!/usr/bin/env bash
# Installs what the suite needs (Debian packages), builds every project, starts the stand-ins
# the tests use (SQL Server on 127.0.0.1:14333, licence server on 127.0.0.1:14301, a CUPS PDF
# printer), runs all tests under Xvfb and prints "N passed, N failed".
set -uo pipefail
cd "$(dirname "$0")"
packages="mono-complete xvfb xauth libsqlite3-0 python3-aiosmtpd cups cups-bsd printer-driver-cups-pdf"
if ! dpkg -s $packages >/dev/null 2>&1; then
  export DEBIAN_FRONTEND=noninteractive
  apt-get update -q >/dev/null && apt-get install -y -q --no-install-recommends $packages >/dev/null || exit 1
fi
dotnet build BackOffice.slnx -nologo -v q -clp:ErrorsOnly || exit 1

export MONO_IOMAP=all
work=$(mktemp -d)
pids=()
cleanup() { kill "${pids[@]}" 2>/dev/null; rm -rf "$work"; }
trap cleanup EXIT
mono stubs/SqlServer/bin/Debug/net48/SqlServerStub.exe 14333 "$work/sqldata" sa Stand-in-1 >"$work/sqlserver.log" 2>&1 &
pids+=($!)
mono stubs/LicenceServer/bin/Debug/net48/LicenceServerStub.exe 14301 >"$work/licence.log" 2>&1 &
pids+=($!)
# The report tests print on a CUPS queue named PDF (Debian's cups-pdf).
running() { lpstat -r 2>/dev/null | grep -q "is running"; }
running || cupsd
for _ in $(seq 50); do running && break; sleep 0.2; done
lpstat -p PDF >/dev/null 2>&1 || lpadmin -p PDF -v cups-pdf:/ -E -m lsb/usr/cups-pdf/CUPS-PDF_opt.ppd || exit 1
for port in 14333 14301; do
  for _ in $(seq 50); do (echo >/dev/tcp/127.0.0.1/$port) 2>/dev/null && break; sleep 0.2; done
done

nugetdir=$(dotnet nuget locals global-packages -l | sed "s/^global-packages: //")
runner="$nugetdir/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
xvfb-run -a mono "$runner" tests/SuiteTests/bin/Debug/net48/SuiteTests.dll -noshadow -xml "$work/results.xml" | tee "$work/out.txt"
status=${PIPESTATUS[0]}
summary=$(grep -E "Total: [0-9]+" "$work/out.txt" | tail -n 1)
total=$(echo "$summary" | sed -E 's/.*Total: ([0-9]+).*/\1/')
failed=$(echo "$summary" | sed -E 's/.*Failed: ([0-9]+).*/\1/')
errors=$(echo "$summary" | sed -E 's/.*Errors: ([0-9]+).*/\1/')
skipped=$(echo "$summary" | sed -E 's/.*Skipped: ([0-9]+).*/\1/')
echo "$((total - failed - skipped)) passed, $((failed + errors)) failed"
[ "$status" -eq 0 ] && [ -n "$summary" ] && [ "$total" -gt 0 ]
