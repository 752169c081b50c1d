#!/usr/bin/env bash
# Starts SeldaRen on this machine with its stand-ins: builds, creates the databases from src/schema.sql (SQL Server
# stand-in), seeds the demo user's companies in Ax_Acesso, points the SMTP and portal host names at 127.0.0.1
# (/etc/hosts, /etc/chromium.d), trusts the local test CA (update-ca-certificates, cert-sync), starts the SMTP and
# portal stand-ins, then the program under Mono. Run as root, with DISPLAY set. Settings (environment): SELDAREN_DADOS (data folder),
# DEMO_EMAIL, DEMO_CNPJ, DEMO_RAZAO. The mails (login codes) are written to $SELDAREN_DADOS/emails.
set -euo pipefail
cd "$(dirname "$0")/.."
DADOS=$(realpath -m "${SELDAREN_DADOS:-$HOME/.seldaren}")
export SELDAREN_SQL_DIR="$DADOS/sql"
EMAIL=${DEMO_EMAIL:-usuario@empresa.example}
CNPJ=${DEMO_CNPJ:-11222333000181}
RAZAO=${DEMO_RAZAO:-EMPRESA DEMONSTRACAO LTDA}
CERT="$DADOS/portal"
mkdir -p "$DADOS/sql" "$DADOS/emails"

for p in src stubs/SqlCmd stubs/Smtp stubs/Portal; do dotnet build "$p" -nologo -v q; done
BIN=src/bin/Debug/net48
SQLCMD="mono stubs/SqlCmd/bin/Debug/net48/sqlcmd.exe"

# Databases: the schema in the central catalog (robo.config.json's ConnStringCentral), the demo user's companies
# (Ax_Acesso) and the demo company's eSocial workspace (ESOCIAL_WORKSPACE).
$SQLCMD -d eSocial -i src/schema.sql >/dev/null
$SQLCMD -d eSocial -Q "DELETE FROM Ax_Acesso WHERE EMAIL = '$EMAIL'" >/dev/null
$SQLCMD -d eSocial -Q "INSERT INTO Ax_Acesso (EMAIL, CNPJ, RAZAO_SOCIAL) VALUES ('$EMAIL', '$CNPJ', '$RAZAO')" >/dev/null
$SQLCMD -d eSocial -Q "INSERT INTO Ax_Acesso (EMAIL, CNPJ, RAZAO_SOCIAL) VALUES ('$EMAIL', '45997418000153', 'SEGUNDA EMPRESA EXEMPLO SA')" >/dev/null
$SQLCMD -d eSocial -Q "DELETE FROM ESOCIAL_WORKSPACE WHERE CNPJ = '$CNPJ'" >/dev/null
$SQLCMD -d eSocial -Q "INSERT INTO ESOCIAL_WORKSPACE (CNPJ, RAZAO_SOCIAL, SIGLA) VALUES ('$CNPJ', '$RAZAO', 'DEMO')" >/dev/null
$SQLCMD -d DEMO_DB -i src/schema.sql >/dev/null    # the demo company's own catalog (SIGLA + _DB): ESOCIAL_FolhaSituacao
printf '{ "ConnStringCentral": "Data Source=localhost;Initial Catalog=eSocial;Integrated Security=True;" }\n' > "$BIN/robo.config.json"

# Host names of the portals and of the SMTP server → this machine.
HOSTS=$(grep -oE '"[a-z0-9.-]+\.(br|com)"' stubs/Portal/Certificado.vb | tr -d '"')
for h in $HOSTS; do grep -qE "^127\.0\.0\.1[[:space:]]+$h\$" /etc/hosts || echo "127.0.0.1 $h" >> /etc/hosts; done
REGRAS=$(for h in $HOSTS; do printf 'MAP %s 127.0.0.1,' "$h"; done)
SANDBOX=$([ "$(id -u)" = 0 ] && echo --no-sandbox || true)
mkdir -p /etc/chromium.d
# (sourced by /usr/bin/chromium; the rules hold spaces, so they go in as one argument)
cat > /etc/chromium.d/seldaren <<EOF
export CHROMIUM_FLAGS="\$CHROMIUM_FLAGS --ignore-certificate-errors $SANDBOX"
set -- "--host-resolver-rules=${REGRAS%,}" "\$@"
EOF

# Stand-ins (the SMTP one makes the local CA and certificate on first start), then the program.
mono stubs/Smtp/bin/Debug/net48/Smtp.exe --porta 587 --pasta "$DADOS/emails" --cert "$CERT" &
PIDS=$!
trap 'kill $PIDS 2>/dev/null || true' EXIT
for _ in $(seq 60); do [ -f "$CERT/server.pfx" ] && break; sleep 0.5; done
# Debian's hook of ca-certificates-mono runs cert-sync on the whole bundle, so Mono keeps the system CAs too. A new CA
# has the old one's name, so the old one leaves the store first.
CA=/usr/local/share/ca-certificates/seldaren-local.crt
if ! cmp -s "$CERT/ca.crt" $CA; then
    rm -f $CA && update-ca-certificates >/dev/null
    cp "$CERT/ca.crt" $CA && update-ca-certificates >/dev/null
fi
mono stubs/Portal/bin/Debug/net48/Portal.exe --porta 443 --pasta "$CERT" --cnpj "$CNPJ" --nome "$RAZAO" &
PIDS="$PIDS $!"
echo "Login: $EMAIL — the code arrives in $DADOS/emails"
SE_CHROMEDRIVER=/usr/bin/chromedriver MONO_IOMAP=all mono "$BIN/SeldaRen.exe"
