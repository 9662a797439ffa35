#!/bin/bash
# Starts a throw-away OpenLDAP (slapd) and FreeRADIUS from Debian's packages on 127.0.0.1, set up
# in DIR, for the testsettings.aspx tests (TestSettingsTests) or to try the page by hand:
#   bash tests/authservers.sh DIR LDAPPORT RADIUSPORT ADMINPASSWORD USERPASSWORD SECRET
# LDAP: ldap://127.0.0.1:LDAPPORT/dc=dmz,dc=test, administrator cn=admin,dc=dmz,dc=test, users
# uid=alice and uid=bob (inetOrgPerson). RADIUS: shared secret SECRET for 127.0.0.1, user alice.
# Both run as daemons; stop them with: kill $(cat DIR/*.pid)
set -e
D=$1 LDAPPORT=$2 RADPORT=$3 ADMINPW=$4 USERPW=$5 SECRET=$6
mkdir -p "$D/ldap" "$D/raddb"

cat > "$D/slapd.conf" <<CONF
include /etc/ldap/schema/core.schema
include /etc/ldap/schema/cosine.schema
include /etc/ldap/schema/inetorgperson.schema
modulepath /usr/lib/ldap
moduleload back_mdb
pidfile $D/slapd.pid
database mdb
maxsize 10485760
suffix "dc=dmz,dc=test"
rootdn "cn=admin,dc=dmz,dc=test"
rootpw $ADMINPW
directory $D/ldap
CONF
{
  printf 'dn: dc=dmz,dc=test\nobjectClass: dcObject\nobjectClass: organization\no: DMZ test\ndc: dmz\n'
  for u in alice bob; do
    printf '\ndn: uid=%s,dc=dmz,dc=test\nobjectClass: inetOrgPerson\nuid: %s\ncn: %s\nsn: %s\nmail: %s@dmz.test\nuserPassword: %s\n' $u $u $u $u $u "$USERPW"
  done
} > "$D/data.ldif"
slapadd -q -f "$D/slapd.conf" -l "$D/data.ldif"
slapd -f "$D/slapd.conf" -h "ldap://127.0.0.1:$LDAPPORT/"

# FreeRADIUS: Debian's configuration with only the files and pap modules and one listener.
cp -a /etc/freeradius/3.0/. "$D/raddb/"
R=$D/raddb
find "$R/mods-enabled" -mindepth 1 ! -name files ! -name pap ! -name always -delete
rm -f "$R"/sites-enabled/*
sed -i -e "s#^raddbdir = .*#raddbdir = $R#" -e "s#^run_dir = .*#run_dir = $D#" -e "s#^logdir = .*#logdir = $D#" \
  -e '/^\s*user = freerad/d' -e '/^\s*group = freerad/d' "$R/radiusd.conf"
printf 'client local {\n  ipaddr = 127.0.0.1\n  secret = %s\n}\n' "$SECRET" > "$R/clients.conf"
printf 'alice Cleartext-Password := "%s"\n' "$USERPW" > "$R/mods-config/files/authorize"
cat > "$R/sites-enabled/dmz" <<CONF
server default {
  listen {
    type = auth
    ipaddr = 127.0.0.1
    port = $RADPORT
  }
  authorize {
    files
    pap
  }
  authenticate {
    Auth-Type PAP {
      pap
    }
  }
}
CONF
freeradius -d "$R"
for i in $(seq 50); do [ -s "$D/freeradius.pid" ] && [ -s "$D/slapd.pid" ] && break; sleep 0.2; done
