#!/bin/bash
# Starts, on this machine, the servers that the program names: MariaDB (database formacion),
# slapd (the directory at mail.solvirel-e.example), OpenSSH (SFTP on port 222) and the mail
# server (smtp.py, port 587). Needs root. A second run leaves running servers as they are.
set -e
RUN=${CURSOS_RUN:-/tmp/cursos_servers}
HERE=$(cd "$(dirname "$0")" && pwd)
mkdir -p "$RUN"
grep -q "mail.solvirel-e.example" /etc/hosts || echo "127.0.0.1 mail.solvirel-e.example" >> /etc/hosts

# MariaDB: the schema of src/formacion.sql and a few rows to log in and see a course
if ! mariadb-admin --socket="$RUN/mysql.sock" ping >/dev/null 2>&1; then
  [ -d "$RUN/mysql" ] || mariadb-install-db --no-defaults --user=root --datadir="$RUN/mysql" \
    --auth-root-authentication-method=normal --skip-test-db >/dev/null
  mariadbd --no-defaults --user=root --datadir="$RUN/mysql" --socket="$RUN/mysql.sock" --port=3306 \
    --bind-address=127.0.0.1 --character-set-server=utf8mb4 --collation-server=utf8mb4_general_ci \
    >"$RUN/mysql.log" 2>&1 &
  until mariadb-admin --socket="$RUN/mysql.sock" ping >/dev/null 2>&1; do sleep 0.5; done
fi
mariadb --socket="$RUN/mysql.sock" -uroot <<SQL
CREATE DATABASE IF NOT EXISTS formacion CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS 'formacion'@'127.0.0.1' IDENTIFIED BY 'formacion';
GRANT ALL ON formacion.* TO 'formacion'@'127.0.0.1';
USE formacion;
SOURCE $HERE/../src/formacion.sql;
INSERT IGNORE INTO empleados VALUES (1001, 'pepe@solvirel-e.example', 1, '12345678', '12345678Z', 'Pepe Pérez'),
  (1002, 'ana@solvirel-pt.example', 1, '87654321', '87654321X', 'Ana Sousa');
INSERT INTO usuarios_sistema (username, password) SELECT 'externo', AES_ENCRYPT(MD5('externo123'), 'formacion')
  FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM usuarios_sistema WHERE username = 'externo');
INSERT IGNORE INTO delegaciones VALUES (1, 'Madrid', 'MAD', 1);
INSERT IGNORE INTO clientes VALUES (1, 'Obras del Norte', 'ON');
INSERT IGNORE INTO periodos_validez VALUES (1, 365);
INSERT IGNORE INTO cursos VALUES (3, 'Prevención de riesgos laborales', 'PRL', 1, 1, 1, 1);
SQL

# slapd: one database per suffix, a person in each
if ! ldapwhoami -x -H ldap://127.0.0.1:389/ >/dev/null 2>&1; then
  cat > "$RUN/slapd.conf" <<CONF
include /etc/ldap/schema/core.schema
include /etc/ldap/schema/cosine.schema
include /etc/ldap/schema/inetorgperson.schema
modulepath /usr/lib/ldap
moduleload back_mdb
pidfile $RUN/slapd.pid
access to attrs=userPassword by anonymous auth by self write by * none
access to * by * read
CONF
  for d in solvirel-e:pepe:pepe123 solvirel-pt:ana:ana123; do
    IFS=: read dom uid pw <<<"$d"
    printf 'database mdb\nsuffix "dc=%s,dc=example"\ndirectory %s\n' "$dom" "$RUN/ldap-$dom" >> "$RUN/slapd.conf"
    mkdir -p "$RUN/ldap-$dom"
  done
  for d in solvirel-e:pepe:pepe123 solvirel-pt:ana:ana123; do
    IFS=: read dom uid pw <<<"$d"
    [ -f "$RUN/ldap-$dom/data.mdb" ] && continue
    slapadd -f "$RUN/slapd.conf" -b "dc=$dom,dc=example" <<LDIF
dn: dc=$dom,dc=example
objectClass: dcObject
objectClass: organization
o: $dom
dc: $dom

dn: ou=people,dc=$dom,dc=example
objectClass: organizationalUnit
ou: people

dn: uid=$uid,ou=people,dc=$dom,dc=example
objectClass: inetOrgPerson
uid: $uid
cn: $uid
sn: $uid
mail: $uid@$dom.example
userPassword: $pw
LDIF
  done
  slapd -d 0 -f "$RUN/slapd.conf" -h ldap://127.0.0.1:389/ >"$RUN/slapd.log" 2>&1 &
  until ldapwhoami -x -H ldap://127.0.0.1:389/ >/dev/null 2>&1; do sleep 0.5; done
fi

# OpenSSH: SFTP on 127.0.0.1:222 for usuario_sftp, who owns the folder that the program names
id usuario_sftp >/dev/null 2>&1 || useradd -m usuario_sftp
echo "usuario_sftp:sftp_formacion" | chpasswd
mkdir -p /var/www/html/portalSolvirel/uploads/cursos /run/sshd
chown -R usuario_sftp /var/www/html/portalSolvirel/uploads/cursos
if ! pgrep -f "sshd -D -e -f $RUN/sshd_config" >/dev/null; then
  [ -f "$RUN/ssh_host_ed25519_key" ] || ssh-keygen -q -t ed25519 -N "" -f "$RUN/ssh_host_ed25519_key"
  cat > "$RUN/sshd_config" <<CONF
Port 222
ListenAddress 127.0.0.1
HostKey $RUN/ssh_host_ed25519_key
PasswordAuthentication yes
UsePAM yes
Subsystem sftp internal-sftp
AllowUsers usuario_sftp
CONF
  /usr/sbin/sshd -D -e -f "$RUN/sshd_config" >"$RUN/sshd.log" 2>&1 &
fi

# Mail server: its certificate trusted by Mono, each message kept in $RUN/mails
if [ ! -f "$RUN/cert.pem" ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=mail.solvirel-e.example" \
    -addext "subjectAltName=DNS:mail.solvirel-e.example" -keyout "$RUN/key.pem" -out "$RUN/cert.pem" 2>/dev/null
fi
# a certificate of the same name trusted before is replaced
rm -f "$HOME/.config/.mono/new-certs/Trust/$(openssl x509 -subject_hash -noout -in "$RUN/cert.pem").0"
cert-sync --quiet --user "$RUN/cert.pem"
if ! pgrep -f "smtp.py $RUN" >/dev/null; then
  /usr/bin/python3 "$HERE/smtp.py" "$RUN" >"$RUN/smtp.log" 2>&1 &
fi
until bash -c "echo >/dev/tcp/127.0.0.1/587" 2>/dev/null && bash -c "echo >/dev/tcp/127.0.0.1/222" 2>/dev/null; do sleep 0.5; done
echo "servers ready in $RUN"
