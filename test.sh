#!/usr/bin/env bash
# Builds the library and passes its tests on a clean checkout: db/setup.sh installs what is missing,
# starts MariaDB and loads db/schema.sql, the SMTP stand-in gets its host name and certificate, then
# dotnet test runs tests/ under Mono.
set -euo pipefail
cd "$(dirname "$0")"
bash db/setup.sh
# The SMTP stand-in in stubs/ answers for smtp.gmail.com, with a self-signed certificate.
grep -q ' smtp.gmail.com$' /etc/hosts || echo '127.0.0.1 smtp.gmail.com' >> /etc/hosts
# Geocoding requests made without a proxy stay on this machine.
grep -q ' maps.googleapis.com$' /etc/hosts || echo '127.0.0.1 maps.googleapis.com' >> /etc/hosts
if [ ! -f stubs/smtp.pfx ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj /CN=smtp.gmail.com -keyout /tmp/alrero-smtp.key -out /tmp/alrero-smtp.crt 2>/dev/null
  openssl pkcs12 -export -in /tmp/alrero-smtp.crt -inkey /tmp/alrero-smtp.key -out stubs/smtp.pfx -passout pass: \
    -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1
fi
set +e
dotnet test tests 2>&1 | tee /tmp/alrero-test.log
rc=${PIPESTATUS[0]}
set -e
# A closing line that counts, from dotnet test's summary.
sed -nE 's/.*Failed: +([0-9]+), Passed: +([0-9]+).*/\2 passed, \1 failed/p' /tmp/alrero-test.log | tail -1
exit "$rc"
