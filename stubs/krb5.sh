#!/bin/bash
# Stand-in for Windows sign-in (Integrated Security=SSPI): a Kerberos realm on loopback.
# Mono's SqlClient performs SSPI through GSSAPI/Kerberos; this script makes a realm (MIT krb5kdc from
# Debian's krb5-kdc), principals for the current user and for the SQL Server SPNs, and a ticket.
# Source it (". stubs/krb5.sh") to get KRB5_CONFIG and KRB5CCNAME exported. Idempotent: a second run
# reuses the database, the running KDC and a valid ticket.
ZF_RUN=${ZF_RUN:-/tmp/zaltefen}
KDIR=$ZF_RUN/krb5
REALM=${ZF_REALM:-ZALTEFEN.LOCAL}
KPORT=${ZF_KDC_PORT:-8688}
KUSER=$(id -un)
mkdir -p "$KDIR"

export KRB5_CONFIG=$KDIR/krb5.conf KRB5_KDC_PROFILE=$KDIR/kdc.conf KRB5CCNAME=FILE:$KDIR/ccache

if [ ! -f "$KDIR/krb5.conf" ]; then
  cat >"$KDIR/krb5.conf" <<EOF
[libdefaults]
  default_realm = $REALM
  dns_lookup_realm = false
  dns_lookup_kdc = false
  dns_canonicalize_hostname = false
  rdns = false
  ignore_acceptor_hostname = true
  forwardable = true
[realms]
  $REALM = {
    kdc = 127.0.0.1:$KPORT
  }
[domain_realm]
  localhost = $REALM
  $(hostname) = $REALM
EOF
  cat >"$KDIR/kdc.conf" <<EOF
[kdcdefaults]
  kdc_listen = 127.0.0.1:$KPORT
  kdc_tcp_listen = 127.0.0.1:$KPORT
[realms]
  $REALM = {
    database_name = $KDIR/principal
    key_stash_file = $KDIR/stash
    acl_file = $KDIR/kadm5.acl
    max_life = 7d
    max_renewable_life = 30d
  }
[logging]
  kdc = FILE:$KDIR/kdc.log
EOF
  : >"$KDIR/kadm5.acl"
fi

if [ ! -f "$KDIR/principal" ]; then
  kdb5_util create -s -r "$REALM" -P "zf-master-$RANDOM$RANDOM" >/dev/null
  for p in "$KUSER" "MSSQLSvc/localhost:1433" "MSSQLSvc/localhost" "MSSQLSvc/$(hostname):1433" \
           "MSSQLSvc/127.0.0.1:1433"; do
    kadmin.local -q "addprinc -randkey $p@$REALM" >/dev/null 2>&1
  done
  kadmin.local -q "ktadd -k $KDIR/user.keytab $KUSER@$REALM" >/dev/null
  kadmin.local -q "ktadd -k $KDIR/service.keytab MSSQLSvc/localhost:1433@$REALM" >/dev/null
fi

if ! { [ -f "$KDIR/kdc.pid" ] && kill -0 "$(cat "$KDIR/kdc.pid")" 2>/dev/null; }; then
  krb5kdc -P "$KDIR/kdc.pid"
  for _ in $(seq 50); do
    (echo >/dev/tcp/127.0.0.1/"$KPORT") 2>/dev/null && break
    sleep 0.1
  done
fi

klist -s 2>/dev/null || kinit -k -t "$KDIR/user.keytab" "$KUSER@$REALM"
