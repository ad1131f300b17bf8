#!/usr/bin/env bash
# Starts the test directory: slapd on ldap://127.0.0.1:389 with the AD-like schema and data of
# this folder, base DC=secman,DC=test, administrator CN=admin,DC=secman,DC=test (password secret).
set -e
here=$(cd "$(dirname "$0")" && pwd)
run=/tmp/secman-slapd
pkill -x slapd || true
sleep 1
rm -rf "$run" && mkdir -p "$run/db"
cat > "$run/slapd.conf" <<CONF
include /etc/ldap/schema/core.schema
include /etc/ldap/schema/cosine.schema
include /etc/ldap/schema/inetorgperson.schema
include $here/ad.schema
pidfile $run/slapd.pid
defaultsearchbase "DC=secman,DC=test"
modulepath /usr/lib/ldap
moduleload back_mdb
database mdb
suffix "DC=secman,DC=test"
rootdn "CN=admin,DC=secman,DC=test"
rootpw secret
directory $run/db
access to * by * read
CONF
slapadd -f "$run/slapd.conf" -l "$here/data.ldif"
slapd -f "$run/slapd.conf" -h ldap://127.0.0.1:389/
for i in $(seq 50); do ldapsearch -x -H ldap://127.0.0.1:389 -b "DC=secman,DC=test" -s base >/dev/null 2>&1 && exit 0; sleep 0.2; done
echo "slapd did not start" >&2; exit 1
