#!/bin/bash
# Installs and starts, on loopback, the real servers the jobs' tests talk to (run as root; running it again is harmless):
#   SMTP      127.0.0.1:2525  python3-aiosmtpd, every message kept as a file in /var/tmp/welnelio/smtp (Maildir new/)
#   IMAP/POP3 127.0.0.1:10143 / 10110  dovecot, user "mailuser" password "mailpass", Maildir /var/tmp/welnelio/mail
#   SFTP      127.0.0.1:2222 and :22  openssh-server, user "sftpuser" password "YOUR_SFTP_PASSWORD", kept in /srv/welnelio-sftp
#   WebDAV    http://127.0.0.1:8090/dav/  apache2 mod_dav, files in /var/tmp/welnelio/dav
#   CalDAV    http://127.0.0.1:5232/  radicale, no authentication
set -euo pipefail
export DEBIAN_FRONTEND=noninteractive
apt-get install -y -qq python3-aiosmtpd dovecot-imapd dovecot-pop3d openssh-server apache2 radicale > /dev/null
W=/var/tmp/welnelio
mkdir -p $W/smtp/cur $W/smtp/new $W/smtp/tmp $W/mail/cur $W/mail/new $W/mail/tmp $W/dav $W/radicale
running() { pgrep -f "$1" > /dev/null; }

# SMTP
running "aiosmtpd.*2525" || (setsid /usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:2525 -c aiosmtpd.handlers.Mailbox $W/smtp > $W/smtp.log 2>&1 &)

# IMAP and POP3
id mailuser > /dev/null 2>&1 || useradd -M -d $W/mail mailuser
echo "mailuser:mailpass" | chpasswd
chown -R mailuser $W/mail
cat > $W/dovecot.conf <<EOF
protocols = imap pop3
listen = 127.0.0.1
base_dir = $W/dovecot-run
ssl = no
disable_plaintext_auth = no
auth_mechanisms = plain login
mail_location = maildir:$W/mail
passdb {
  driver = pam
}
userdb {
  driver = static
  args = uid=mailuser gid=mailuser home=$W/mail
}
service imap-login {
  inet_listener imap {
    port = 10143
  }
}
service pop3-login {
  inet_listener pop3 {
    port = 10110
  }
}
pop3_uidl_format = %08Xu%08Xv
log_path = $W/dovecot.log
EOF
running "dovecot -c $W/dovecot.conf" || dovecot -c $W/dovecot.conf

# SFTP
id sftpuser > /dev/null 2>&1 || useradd -m sftpuser
mkdir -p /run/sshd
ssh-keygen -A > /dev/null
# ArcManager logs on as sftpuser with the password of its ArcManagerConfig.xml, on port 22 of its partner host (mapped to
# 127.0.0.1 by stubs/setup-hosts.sh), and reads the absolute path /sftpuser/AccountingPostback: sftpuser is kept
# in /srv/welnelio-sftp (its / there), which holds that folder and its home.
echo "sftpuser:YOUR_SFTP_PASSWORD" | chpasswd
S=/srv/welnelio-sftp
mkdir -p $S/sftpuser/AccountingPostback $S/home/sftpuser
chown sftpuser $S/sftpuser $S/sftpuser/AccountingPostback $S/home/sftpuser
printf 'Port 2222\nPort 22\nListenAddress 127.0.0.1\nPasswordAuthentication yes\nUsePAM yes\nSubsystem sftp internal-sftp\nPidFile %s/sshd.pid\nMatch User sftpuser\n  ChrootDirectory %s\n' $W $S > $W/sshd_config
if running "sshd -f $W/sshd_config"; then kill -HUP "$(cat $W/sshd.pid)"; else /usr/sbin/sshd -f $W/sshd_config; fi

# WebDAV
a2enmod -q dav dav_fs > /dev/null
chown -R www-data $W/dav
cat > /etc/apache2/sites-available/welnelio-dav.conf <<EOF
Listen 127.0.0.1:8090
<VirtualHost 127.0.0.1:8090>
  DavLockDB /var/tmp/welnelio/davlock
  Alias /dav $W/dav
  <Directory $W/dav>
    Dav On
    Require all granted
  </Directory>
</VirtualHost>
EOF
a2ensite -q welnelio-dav > /dev/null
# apache2 keeps to the WebDAV port: ports 80 and 443 are left to the HTTP stand-in (stubs/HttpStandIn).
a2dissite -q 000-default > /dev/null
: > /etc/apache2/ports.conf
chown www-data $W
(apache2ctl -k graceful 2> /dev/null || apache2ctl -k start)

# CalDAV
cat > $W/radicale.conf <<EOF
[server]
hosts = 127.0.0.1:5232
[auth]
type = none
[rights]
type = from_file
file = $W/radicale.rights
[storage]
filesystem_folder = $W/radicale
EOF
printf '[all]\nuser: .*\ncollection: .*\npermissions: RrWw\n' > $W/radicale.rights
running "radicale.*$W/radicale.conf" || (setsid /usr/bin/python3 -m radicale --config $W/radicale.conf > $W/radicale.log 2>&1 &)
sleep 2
