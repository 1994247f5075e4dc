#!/usr/bin/env bash
# Start command of Import VAT XL with its stand-ins. Builds, makes a fresh XL folder (outside the
# repository) with the stand-in database made from stubs/seed.sql, starts the SQL Server stand-in
# on 127.0.0.1 at a free port, writes the program's connection settings into Mono's per-user
# registry store and runs the program; the stand-in stops when the program closes.
set -eu
cd "$(dirname "$0")/.."
dotnet build ImportVATXL.slnx -nologo -v q > /dev/null
XL=$(mktemp -d /tmp/ImportVATXL.XXXXXX)
export LANG=pl_PL.UTF-8
mono stubs/SqlServerStandin/bin/Debug/net48/SqlServerStandin.exe "$XL/XL.sqlite" 0 stubs/seed.sql > "$XL/standin.log" &
STANDIN=$!
trap 'kill $STANDIN 2>/dev/null' EXIT
PORT=
while [ -z "$PORT" ]; do sleep 0.2; kill -0 $STANDIN; PORT=$(sed -n 's/^Port //p' "$XL/standin.log"); done
KEY="$HOME/.mono/registry/CurrentUser/software/jk/jkimportvatjpkvatxl"
mkdir -p "$KEY"
cat > "$KEY/values.xml" <<XML
<values>
<value name="Serwer" type="string">127.0.0.1,$PORT</value>
<value name="Serwer_Baza" type="string">ERPXL_GarlaTo</value>
<value name="Serwer_User" type="string">sa</value>
<value name="Serwer_Haslo" type="string">standin</value>
<value name="Ścieżka do XL-a" type="string">$XL</value>
</values>
XML
echo "XL folder: $XL"
mono src/bin/Debug/net48/JKImportVATJPKVATXL.exe "$@"
