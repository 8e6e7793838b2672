#!/usr/bin/env bash
# Lays out a working folder and starts what the library talks to, or stops it again.
#   scripts/standins.sh start DIR   DIR/run is the working folder, DIR/mail the mailbox, DIR/logs the servers' logs
#   scripts/standins.sh stop DIR
# Ports (the demo data, example/App.config and tests/App.config name the same ones):
# SQL Server stand-in 14330, PAC stand-in 18080, SMTP server 10025, all on 127.0.0.1.
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
cmd=$1; dir=$(mkdir -p "$2" && cd "$2" && pwd)

if [ "$cmd" = stop ]; then
  [ -f "$dir/pids" ] && while read -r pid; do kill "$pid" 2>/dev/null || true; done < "$dir/pids"
  rm -f "$dir/pids"
  exit 0
fi

rm -rf "$dir/run" "$dir/data" "$dir/mail" "$dir/pki" "$dir/logs"
mkdir -p "$dir/run" "$dir/data" "$dir/mail"/{cur,new,tmp} "$dir/pki" "$dir/logs"
year=$(date +%Y)

# Seal certificates made here, never committed: the issuer's (CSD) and the PAC's own. The serial
# number is the hex of the certificate number's 20 ASCII digits, as SAT issues them.
cert() { # name subject number password
  local serial; serial=0x$(printf '%s' "$4" | od -An -tx1 | tr -d ' \n')
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "$2" -set_serial "$serial" \
    -keyout "$dir/pki/$1.key" -out "$dir/pki/$1.pem" 2>/dev/null
  openssl x509 -in "$dir/pki/$1.pem" -outform DER -out "$dir/pki/$1.cer"
  openssl pkcs12 -export -in "$dir/pki/$1.pem" -inkey "$dir/pki/$1.key" -out "$dir/pki/$1.pfx" -passout "pass:$3" \
    -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1
}
cert csd_demo "/CN=TIENDA DEMO SA DE CV/x500UniqueIdentifier=EKU9003173C9" demo1234 30001000000500003416
cert pac_demo "/CN=PAC DE PRUEBAS/x500UniqueIdentifier=SPR190613I52" pac1234 30001000000500003456

# The working folder: under Mono each fixed Windows path of the library is one file name here.
run=$dir/run
printf 'DEMO\n127.0.0.1,14330\n' > "$run/C:\\SierraDocs\\WSDL\\Url.txt"
cp "$root/src/WSDL/Base/cadenaoriginal_3_3.xslt" "$run/C:\\SierraDocs\\WSDL\\Base\\cadenaoriginal_3_3.xslt"
cp "$root/src/WSDL/Base/cfdv33.xsd" "$run/C:\\SierraDocs\\WSDL\\Base\\cfdv33.xsd"
cp "$dir/pki/csd_demo.cer" "$run/C:\\SierraDocs\\WSDL\\Cer\\csd_demo.cer"
cp "$dir/pki/csd_demo.pfx" "$run/C:\\SierraDocs\\WSDL\\Cer\\csd_demo.pfx"
cp "$root/src/Imag/sierra6-2.jpg" "$run/C:\\SierraDocs\\Imag\\sierra6-2.jpg"

: > "$dir/pids"
dotnet "$root/stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll" 14330 "$dir/data" \
  --load "BDRfc_DEMO_$year" "$root/src/Sql/BDRfc.sql" --load "BDRfc_DEMO_$year" "$root/example/BDRfc-demo.sql" \
  --load BDWeb "$root/src/Sql/BDWeb.sql" --load BDWeb "$root/example/BDWeb-demo.sql" > "$dir/logs/sqlserver.log" 2>&1 &
echo $! >> "$dir/pids"
mono "$root/stubs/Pac/bin/Debug/net48/Pac.exe" 18080 demo demo-pac SPR190613I52 "$dir/pki/pac_demo.pfx" pac1234 \
  "$root/src/WSDL/Base/cadenaoriginal_3_3.xslt" > "$dir/logs/pac.log" 2>&1 &
echo $! >> "$dir/pids"
/usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:10025 -c aiosmtpd.handlers.Mailbox "$dir/mail" > "$dir/logs/smtp.log" 2>&1 &
echo $! >> "$dir/pids"

for port in 14330 18080 10025; do
  for _ in $(seq 100); do (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null && break; sleep 0.2; done
  (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null || { echo "port $port did not open; see $dir/logs" >&2; "$0" stop "$dir"; exit 1; }
done
