#!/bin/bash
# Runs one example per sign-in part against the directory stand-in (slapd on 127.0.0.1:3890 with
# examples/accounts.ldif), each with a right and a wrong password.
set -e
cd "$(dirname "$0")"
LDAP_PORT=3890 bash ../scripts/ldap.sh accounts.ldif
trap 'LDAP_PORT=3890 bash ../scripts/ldap.sh stop' EXIT
for p in LDAPGARVEZA ADConnection My LDAPZALDATRA pridatec; do
    dotnet build -v q -nologo -o "bin/$p" $p >/dev/null || dotnet build -nologo -o "bin/$p" $p
done
# LDAPGARVEZA is built for .NET 10, the others for .NET Framework 4.8, run by Mono.
dotnet bin/LDAPGARVEZA/Example.dll alice alice-secret
dotnet bin/LDAPGARVEZA/Example.dll alice wrong
for p in ADConnection My LDAPZALDATRA pridatec; do
    mono bin/$p/Example.exe bob bob-secret
    mono bin/$p/Example.exe bob wrong
done
