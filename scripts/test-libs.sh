#!/bin/bash
# Builds the five sign-in library parts and runs their tests against the directory stand-in
# (slapd on 127.0.0.1:3891 with tests/ldap/accounts.ldif); exits non-zero on any failure.
set -e
cd "$(dirname "$0")/.."
export LDAP_PORT=3891
bash scripts/ldap.sh tests/ldap/accounts.ldif
trap 'bash scripts/ldap.sh stop' EXIT
for p in LDAPGARVEZA/src/LDAPGARVEZA.vbproj ADConnection/src/ADConnection.vbproj My/src/My.csproj \
         LDAPZALDATRA/src/LDAPZALDATRA.vbproj pridatec/src/pridatec.vbproj; do
    dotnet build -nologo -v q "$p"
done
rc=0
for t in tests/LDAPGARVEZA.Tests tests/Libs.Tests tests/My.Tests; do
    dotnet test -nologo "$t" || rc=1
done
exit $rc
