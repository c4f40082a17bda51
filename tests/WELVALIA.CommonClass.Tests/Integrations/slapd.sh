#!/usr/bin/env bash
# Starts OpenLDAP's slapd (Debian packages slapd and ldap-utils) on 127.0.0.1:3890 for the LDAP
# wrapper's tests: an empty directory dc=welvalia,dc=test, administrator cn=admin,dc=welvalia,dc=test
# with password "secret", its files in a folder of its own (default: $TMPDIR/welvalia-slapd).
# Anonymous clients may write too: under Mono, closing an entry bound with a name sends an unbind that
# races the LDAP client's reader thread and now and then brings the runtime down, so the tests bind
# anonymously.
# Usage: slapd.sh [start|stop] [folder]. Starting again while it runs gives a fresh, empty directory.
set -euo pipefail
action=${1:-start}
dir=${2:-${TMPDIR:-/tmp}/welvalia-slapd}
url=ldap://127.0.0.1:3890/
suffix=dc=welvalia,dc=test

if [ -f "$dir/slapd.pid" ]; then
  kill "$(cat "$dir/slapd.pid")" 2>/dev/null || true
  for _ in $(seq 50); do [ -f "$dir/slapd.pid" ] || break; sleep 0.1; done
fi
[ "$action" = stop ] && exit 0

rm -rf "$dir" && mkdir -p "$dir/db"
cat > "$dir/slapd.conf" <<CONF
allow update_anon
include /etc/ldap/schema/core.schema
include /etc/ldap/schema/cosine.schema
include /etc/ldap/schema/inetorgperson.schema
modulepath /usr/lib/ldap
moduleload back_mdb
pidfile $dir/slapd.pid
database mdb
maxsize 10485760
suffix "$suffix"
rootdn "cn=admin,$suffix"
rootpw secret
directory $dir/db
access to * by * write
CONF
slapd -f "$dir/slapd.conf" -h "$url"
for _ in $(seq 50); do
  ldapsearch -x -H "$url" -b "" -s base >/dev/null 2>&1 && break
  sleep 0.1
done
ldapadd -x -H "$url" -D "cn=admin,$suffix" -w secret >/dev/null <<LDIF
dn: $suffix
objectClass: dcObject
objectClass: organization
dc: welvalia
o: WELVALIA
LDIF
echo "slapd: $url $suffix"
