#!/usr/bin/env bash
# Invoices a demo ticket the way a host does: builds if needed, starts the stand-ins with a fresh
# working folder and databases, runs the example, stops what it started and says where things are.
#   scripts/example.sh <correo> <nombre> <rfc> <ticket>
set -euo pipefail
[ $# -eq 4 ] || { echo "usage: scripts/example.sh <correo> <nombre> <rfc> <ticket>" >&2; exit 2; }
root=$(cd "$(dirname "$0")/.." && pwd)
work=${VALREVEX_WORK:-$root/work/example}
bash "$root/scripts/build.sh"
bash "$root/scripts/standins.sh" start "$work"
trap 'bash "$root/scripts/standins.sh" stop "$work"' EXIT
status=0
(cd "$work/run" && mono "$root/example/bin/Debug/net48/Example.exe" "$@") || status=$?
sleep 1
echo
echo "Working folder (each Windows path of the library is one file name there): $work/run"
(cd "$work/run" && ls -1 | grep -E '\\FE\\Ventas\\(Cfd|Pdf)\\.*\.(xml|pdf)$|\\WSDL\\Docs\\.*\.zip$|\\WSDL\\Logs\\' | sed 's/^/  /') || true
echo "Mail received by the SMTP server: $work/mail/new"
ls -1 "$work/mail/new" | sed 's/^/  /'
echo "Stand-ins' logs: $work/logs"
exit $status
