#!/bin/bash
# Starts the loopback directory: Debian's slapd on 127.0.0.1:389 standing in for DC01, the
# domain controller of arkwe.test (NetBIOS ARKWE, base DN DC=arkwe,DC=test), with the schema
# subset in ad.schema and a fresh copy of domain.ldif and configuration.ldif, plus a computer
# account for this machine. Stops an instance it started before (and the package's own slapd
# service, which holds the port), waits until the server answers, and maps the domain's and
# its servers' names (and the WMI stand-in's hosts) to 127.0.0.1 in /etc/hosts where they are missing. Needs root.
set -e
DIR="$(cd "$(dirname "$0")" && pwd)"
DATA="${ARKWE_DIRECTORY_DATA:-/tmp/arkwe-directory}"
URL="ldap://127.0.0.1:389/"
BASE="DC=arkwe,DC=test"
CONFIG="CN=Configuration,$BASE"

# A previous instance of this script.
if [ -f "$DATA/slapd.pid" ]; then
    pid="$(cat "$DATA/slapd.pid")"
    if grep -qF "$DATA/slapd.conf" "/proc/$pid/cmdline" 2>/dev/null; then
        kill "$pid" || true
        for i in $(seq 50); do [ -d "/proc/$pid" ] || break; sleep 0.1; done
    fi
fi
# The package's service listens on every address, 127.0.0.1:389 included.
if (exec 3<>/dev/tcp/127.0.0.1/389) 2>/dev/null; then
    service slapd stop >/dev/null 2>&1 || true
    [ ! -f /run/slapd/slapd.pid ] || kill "$(cat /run/slapd/slapd.pid)" 2>/dev/null || true
    for i in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/389) 2>/dev/null || break; sleep 0.1; done
fi

rm -rf "$DATA"
mkdir -p "$DATA/domain" "$DATA/configuration"
sed -e "s|@DIR@|$DIR|g" -e "s|@DATA@|$DATA|g" "$DIR/slapd.conf" > "$DATA/slapd.conf"
cp "$DIR/domain.ldif" "$DATA/domain.ldif"

# This machine joins the domain as a member server, unless the seed already names it.
HOST="$(uname -n | cut -d. -f1 | tr '[:lower:]' '[:upper:]')"
if ! grep -qi "^dn: CN=$HOST," "$DATA/domain.ldif"; then
    # SID S-1-5-21-2814950513-1468092736-3160563412-1120: the domain SID's 24 bytes, then RID
    # 1120 (0x460) little-endian.
    sid="AQUAAAAAAAUVAAAAcbzIp0BRgVfUXmK8$(printf '\x60\x04\x00\x00' | base64)"
    guid="$(printf "$(printf '%s' "$HOST" | md5sum | cut -c1-32 | sed 's/../\\x&/g')" | base64)"
    now="$(( ($(date +%s) + 11644473600) * 10000000 ))"
    cat >> "$DATA/domain.ldif" <<LDIF

dn: CN=$HOST,CN=Computers,$BASE
objectClass: top
objectClass: person
objectClass: organizationalPerson
objectClass: user
objectClass: computer
cn: $HOST
name: $HOST
sAMAccountName: $HOST\$
msDS-PrincipalName: ARKWE\\$HOST\$
objectCategory: computer
objectGUID:: $guid
objectSid:: $sid
userAccountControl: 4096
primaryGroupID: 515
operatingSystem: Windows Server 2019 Standard
logonCount: 1
lastLogon: $now
pwdLastSet: $now
LDIF
fi

slapadd -q -f "$DATA/slapd.conf" -b "$CONFIG" -l "$DIR/configuration.ldif"
slapadd -q -f "$DATA/slapd.conf" -b "$BASE" -l "$DATA/domain.ldif"
slapd -f "$DATA/slapd.conf" -h "$URL"

for i in $(seq 100); do
    ldapsearch -x -LLL -H "$URL" -b "" -s base defaultNamingContext >/dev/null 2>&1 && break
    sleep 0.1
done
ldapsearch -x -LLL -H "$URL" -b "" -s base defaultNamingContext >/dev/null

# The domain, its domain controller and the Hyper-V hosts resolve to this machine, and so do
# the WMI stand-in's hosts (stubs/wmi/hosts.xml) HVHOST02 and FILESRV01. The workstations WS01
# and WS02 stay unresolved, as computers that are switched off.
missing=""
for name in arkwe.test dc01.arkwe.test DC01 hv01.arkwe.test HV01 hv02.arkwe.test HV02 HVHOST02 FILESRV01; do
    awk -v n="$name" 'BEGIN{f=1} !/^[[:space:]]*#/ {for (i=2; i<=NF && $i !~ /^#/; i++) if (tolower($i)==tolower(n)) f=0} END{exit f}' /etc/hosts \
        || missing="$missing $name"
done
if [ -n "$missing" ]; then
    [ -z "$(tail -c1 /etc/hosts)" ] || echo >> /etc/hosts
    echo "127.0.0.1$missing" >> /etc/hosts
fi
echo "directory: arkwe.test on $URL (base $BASE, pid $(cat "$DATA/slapd.pid"))"
