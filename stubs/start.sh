#!/bin/bash
# Starts the stand-ins that the file management server uses here, in place of SQL Server:
# PostgreSQL on 127.0.0.1 in its own cluster with the schema and seed, the TDS stand-in
# stubs/SqlServer in front of it, and the server's registry settings (Mono's registry files)
# pointing at it. Run again, it starts only what is not running. Logs go to $FILEMGR_WORK.
# Seed logins: admin / admin (group ZZZ, the server's admin), user1 / user1 (group 001).
set -e
here=$(cd "$(dirname "$0")" && pwd)
work=${FILEMGR_WORK:-/tmp/filemgr}
pgport=${FILEMGR_PGPORT:-54329}
tdsport=${FILEMGR_TDSPORT:-14330}
dbpass=filemgr-pass
key=a1b2c3d4e5f6g7
mkdir -p "$work"

# EC_password of Module1: PBKDF2-SHA1 (1000 rounds) gives the AES-256 key and IV, CBC, Base64.
ec() {
    local k
    k=$(openssl kdf -keylen 48 -kdfopt digest:SHA1 -kdfopt pass:"$2" -kdfopt salt:"saltは必ず8バイト以上" \
        -kdfopt iter:1000 PBKDF2 | tr -d ':')
    printf '%s' "$1" | openssl enc -aes-256-cbc -K "${k:0:64}" -iv "${k:64:32}" -base64 -A
}

bin=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -1)
pg() { runuser -u postgres -- "$bin/$@"; }
sql() { pg psql -q -v ON_ERROR_STOP=1 -h "$work" -p "$pgport" -U postgres "$@"; }
if [ ! -d "$work/pg" ]; then
    install -d -o postgres "$work/pg"
    chown postgres "$work"
    pg initdb -D "$work/pg" -U postgres --auth-local=trust --auth-host=scram-sha-256 -E UTF8 --locale=C.UTF-8 >/dev/null
    fresh=1
fi
if ! pg pg_ctl -D "$work/pg" status >/dev/null; then
    pg pg_ctl -D "$work/pg" -l "$work/pg.log" -w -o "-h 127.0.0.1 -p $pgport -k $work" start >/dev/null
fi
if [ -n "$fresh" ]; then
    sql -c "CREATE ROLE filemgr LOGIN PASSWORD '$dbpass'" -c "CREATE DATABASE filemgr OWNER filemgr"
    # The two T-SQL forms that the server's SQL uses and PostgreSQL lacks.
    sql -d filemgr -c "CREATE FUNCTION newid() RETURNS text LANGUAGE sql AS 'SELECT gen_random_uuid()::text'" \
        -c "CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat)"
    sql -d filemgr -c "SET ROLE filemgr" -f "$here/../002_part/schema.sql"
    sql -d filemgr -c "SET ROLE filemgr" -v admin_pw="$(ec admin $key)" -v user_pw="$(ec user1 $key)" -f "$here/seed.sql"
fi

if ! (exec 3<>/dev/tcp/127.0.0.1/$tdsport) 2>/dev/null; then
    dotnet build -v q -nologo "$here/SqlServer" >/dev/null
    nohup dotnet "$here/SqlServer/bin/Debug/net10.0/SqlServer.dll" "$tdsport" "$pgport" >>"$work/sqlserver.log" 2>&1 &
    for i in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/$tdsport) 2>/dev/null && break; sleep 0.2; done
fi

reg="$HOME/.mono/registry/CurrentUser/software/jalmetra/ファイル管理クライアントサーバシステム"
mkdir -p "$reg"
value() { printf '<value name="%s"\ntype="string">%s</value>\n' "$1" "$2"; }
{
    echo "<values>"
    value SQL_CN "Data Source=127.0.0.1,$tdsport;Initial Catalog=filemgr;User ID=filemgr;Password=[**********]"
    value SQL_PASSWORD "$(ec $dbpass $key)"
    value FTP_URL "${FILEMGR_FTP_URL:-ftp://127.0.0.1:2121/}"
    value FTP_USER "${FILEMGR_FTP_USER:-ftpuser}"
    value FTP_PASSWORD "$(ec "${FILEMGR_FTP_PASSWORD:-ftppass}" $key)"
    echo "</values>"
} >"$reg/values.xml"
