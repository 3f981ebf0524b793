#!/bin/bash
# LDAP directory host for the ActiveDirectory user directory source: Debian's slapd on 127.0.0.1:389,
# base dc=requestmanager,dc=test, users with the AD attribute names of stubs/slapd/ad-schema.ldif.
# Setting: ActiveDirectory/ActiveDirectoryLdapPath = LDAP://127.0.0.1:389/ou=Users,dc=requestmanager,dc=test
# Idempotent; run as root.
set -e
REPO=$(cd "$(dirname "$0")/../.." && pwd)
BASE=dc=requestmanager,dc=test
ADMIN=(-x -H ldap://127.0.0.1:389 -D "cn=admin,$BASE" -w admin)
export DEBIAN_FRONTEND=noninteractive
debconf-set-selections <<SEL
slapd slapd/no_configuration boolean false
slapd slapd/domain string requestmanager.test
slapd shared/organization string RequestManager
slapd slapd/password1 password admin
slapd slapd/password2 password admin
slapd slapd/purge_database boolean true
slapd slapd/move_old_database boolean true
SEL
if ! dpkg -s slapd ldap-utils >/dev/null 2>&1; then
  apt-get update -qq
  apt-get install -y -qq slapd ldap-utils >/dev/null
fi
PIDFILE=/var/run/slapd/slapd.pid
if ! slapcat -n0 2>/dev/null | grep -qx "olcSuffix: $BASE"; then
  [ -s $PIDFILE ] && kill "$(cat $PIDFILE)" 2>/dev/null && sleep 1
  dpkg-reconfigure -f noninteractive slapd >/dev/null 2>&1
fi
sed -i 's|^SLAPD_SERVICES=.*|SLAPD_SERVICES="ldap://127.0.0.1:389/ ldapi:///"|' /etc/default/slapd
# A slapd that the package's own start put on every interface is restarted on loopback.
ss -ltn 2>/dev/null | grep -Eq '(0\.0\.0\.0|\*|\[::\]):389 ' && kill "$(cat $PIDFILE)" && sleep 1
if ! ldapsearch -x -H ldap://127.0.0.1:389 -b "" -s base >/dev/null 2>&1; then
  install -d -o openldap -g openldap /var/run/slapd
  slapd -h "ldap://127.0.0.1:389/ ldapi:///" -u openldap -g openldap -F /etc/ldap/slapd.d
  for i in $(seq 20); do ldapsearch -x -H ldap://127.0.0.1:389 -b "" -s base >/dev/null 2>&1 && break; sleep 0.5; done
fi
ldapsearch -Q -LLL -Y EXTERNAL -H ldapi:/// -b cn=schema,cn=config "(cn=*ad-user)" dn | grep -q ad-user \
  || ldapadd -Q -Y EXTERNAL -H ldapi:/// -f "$REPO/stubs/slapd/ad-schema.ldif" >/dev/null
# alice and bob are enabled (userAccountControl 512), carol is disabled (514), dave has no mail.
ldapadd -c "${ADMIN[@]}" >/dev/null 2>&1 <<LDIF || true
dn: ou=Users,$BASE
objectClass: organizationalUnit
ou: Users

dn: uid=alice,ou=Users,$BASE
objectClass: inetOrgPerson
objectClass: user
uid: alice
cn: Alice Archer
sn: Archer
displayName: Alice Archer
mail: alice@requestmanager.test
sAMAccountName: alice
userPrincipalName: alice@requestmanager.test
msDS-PrincipalName: RM\alice
userAccountControl: 512
objectCategory: person

dn: uid=bob,ou=Users,$BASE
objectClass: inetOrgPerson
objectClass: user
uid: bob
cn: Bob Baker
sn: Baker
displayName: Bob Baker
mail: bob@requestmanager.test
sAMAccountName: bob
userPrincipalName: bob@requestmanager.test
msDS-PrincipalName: RM\bob
userAccountControl: 512
objectCategory: person

dn: uid=carol,ou=Users,$BASE
objectClass: inetOrgPerson
objectClass: user
uid: carol
cn: Carol Clark
sn: Clark
displayName: Carol Clark
mail: carol@requestmanager.test
sAMAccountName: carol
userPrincipalName: carol@requestmanager.test
msDS-PrincipalName: RM\carol
userAccountControl: 514
objectCategory: person

dn: uid=dave,ou=Users,$BASE
objectClass: inetOrgPerson
objectClass: user
uid: dave
cn: Dave Dent
sn: Dent
displayName: Dave Dent
sAMAccountName: dave
userPrincipalName: dave@requestmanager.test
msDS-PrincipalName: RM\dave
userAccountControl: 512
objectCategory: person
LDIF
ldapsearch -x -H ldap://127.0.0.1:389 -b "uid=dave,ou=Users,$BASE" -s base dn >/dev/null
echo "slapd: ldap://127.0.0.1:389/ ($BASE)"
