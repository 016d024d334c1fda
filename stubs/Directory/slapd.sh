#!/bin/sh
# Stand-in for an Active Directory domain controller: starts Debian's slapd (packages slapd, ldap-utils) on 127.0.0.1 with its own
# generated configuration and a fresh copy of the domain (schema.schema, users.ldif, rootdse.ldif); no system configuration is used.
# Usage: slapd.sh start | stop. Settings: LDAP_STANDIN_PORT (13890), LDAP_STANDIN_DATA (a folder of its own under the temp folder).
set -e
PATH=$PATH:/usr/sbin
here=$(cd "$(dirname "$0")" && pwd)
port=${LDAP_STANDIN_PORT:-13890}
data=${LDAP_STANDIN_DATA:-${TMPDIR:-/tmp}/ldap-standin-$port}
stop() {
    [ -f "$data/slapd.pid" ] || return 0
    pid=$(cat "$data/slapd.pid")
    kill "$pid" 2>/dev/null || true
    while kill -0 "$pid" 2>/dev/null; do sleep 0.1; done
    rm -f "$data/slapd.pid"
}
case "$1" in
    stop) stop; exit 0 ;;
    start) ;;
    *) echo "usage: $0 start|stop" >&2; exit 2 ;;
esac
stop
rm -rf "$data"
mkdir -p "$data/db"
# slapd.conf form: the root DSE file is read after the schema that defines its attribute (in cn=config form it is read before).
cat > "$data/slapd.conf" <<CONFIG
include /etc/ldap/schema/core.schema
include /etc/ldap/schema/cosine.schema
include /etc/ldap/schema/inetorgperson.schema
include $here/schema.schema
pidfile $data/slapd.pid
argsfile $data/slapd.args
rootDSE $here/rootdse.ldif
modulepath /usr/lib/ldap
moduleload back_mdb
access to dn.base="" by * read
access to dn.base="cn=Subschema" by * read
idletimeout 2
database mdb
suffix "dc=standin,dc=local"
directory $data/db
access to attrs=userPassword by anonymous auth by * none
access to * by users read by * none
CONFIG
# Last logons relative to today, as file times (100-nanosecond ticks since 1601).
filetime() { echo $(( ($(date -d "$1" +%s) + 11644473600) * 10000000 )); }
sed -e "s/%LOGON_0%/$(filetime now)/" -e "s/%LOGON_1%/$(filetime '-1 day')/" \
    -e "s/%LOGON_30%/$(filetime '-30 days')/" "$here/users.ldif" > "$data/users.ldif"
slapadd -q -f "$data/slapd.conf" -l "$data/users.ldif"
slapd -h "ldap://127.0.0.1:$port/" -f "$data/slapd.conf"
tries=0
until ldapsearch -x -H "ldap://127.0.0.1:$port/" -s base -b "" defaultNamingContext >/dev/null 2>&1; do
    tries=$((tries + 1)); [ $tries -lt 100 ] || { echo "LDAP stand-in did not start" >&2; exit 1; }; sleep 0.1
done
echo "LDAP stand-in ready on 127.0.0.1:$port"
