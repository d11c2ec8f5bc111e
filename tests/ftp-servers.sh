#!/usr/bin/env bash
# Starts or stops, on 127.0.0.1, the file servers that tests of the FTP, FTPS and SFTP upload use,
# from Debian's packages vsftpd, openssh-server and openssl (run as root; it installs them if missing):
#   tests/ftp-servers.sh start DIR   configs, keys, logs and pids under DIR; uploads land in DIR/root
#   tests/ftp-servers.sh stop DIR
# Ports (environment, with defaults): FTP_PORT=2121 (plain FTP, and FTPS with explicit TLS: AUTH TLS),
# FTPS_IMPLICIT_PORT=2990 (FTPS with implicit TLS), SFTP_PORT=2222 (SFTP). The TLS certificate is
# self-signed (DIR/ftps.crt). Login: FTP_TEST_USER / FTP_TEST_PASSWORD (pptest / pptest-pw), a local
# account the script makes; FTP and SFTP sessions start in DIR/root (the account's home stays /, so that
# runs in other folders at the same time don't move it); DIR/root/upload is a folder it may write to.
set -euo pipefail
cmd=${1:-}; dir=${2:-}
[ -n "$dir" ] && [ "$cmd" = start -o "$cmd" = stop ] || { echo "usage: $0 start|stop DIR" >&2; exit 2; }
FTP_PORT=${FTP_PORT:-2121} FTPS_IMPLICIT_PORT=${FTPS_IMPLICIT_PORT:-2990} SFTP_PORT=${SFTP_PORT:-2222}
FTP_TEST_USER=${FTP_TEST_USER:-pptest} FTP_TEST_PASSWORD=${FTP_TEST_PASSWORD:-pptest-pw}

stop() {
  for p in "$dir"/*.pid; do
    [ -f "$p" ] && kill "$(cat "$p")" 2>/dev/null || true
    rm -f "$p"
  done
}
stop
[ "$cmd" = stop ] && exit 0

if [ ! -x /usr/sbin/vsftpd ] || [ ! -x /usr/sbin/sshd ] || ! command -v openssl >/dev/null; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq vsftpd openssh-server openssl >/dev/null
fi
mkdir -p "$dir/root" "$dir/empty"
dir=$(cd "$dir" && pwd)
chmod o+x "$dir"  # the test account must reach DIR/root
if id "$FTP_TEST_USER" >/dev/null 2>&1; then
  [ "$(getent passwd "$FTP_TEST_USER" | cut -d: -f6)" = / ] || usermod -d / "$FTP_TEST_USER"
else useradd -M -d / -s /bin/sh "$FTP_TEST_USER"; fi
echo "$FTP_TEST_USER:$FTP_TEST_PASSWORD" | chpasswd
mkdir -p "$dir/root/upload" && chown "$FTP_TEST_USER" "$dir/root/upload"
[ -f "$dir/ftps.key" ] || openssl req -x509 -newkey rsa:2048 -nodes -days 30 -subj /CN=127.0.0.1 \
  -keyout "$dir/ftps.key" -out "$dir/ftps.crt" 2>/dev/null
[ -f "$dir/ssh_host_ed25519_key" ] || ssh-keygen -q -t ed25519 -N '' -f "$dir/ssh_host_ed25519_key"

vsftpd_conf() {  # $1 name, $2 port, $3 implicit_ssl
  cat > "$dir/$1.conf" <<CONF
listen=YES
listen_address=127.0.0.1
listen_port=$2
background=NO
anonymous_enable=NO
local_enable=YES
write_enable=YES
local_umask=022
local_root=$dir/root
pam_service_name=vsftpd
secure_chroot_dir=$dir/empty
seccomp_sandbox=NO
isolate=NO
isolate_network=NO
xferlog_enable=YES
vsftpd_log_file=$dir/$1.log
ssl_enable=YES
implicit_ssl=$3
force_local_logins_ssl=NO
force_local_data_ssl=NO
ssl_ciphers=HIGH
rsa_cert_file=$dir/ftps.crt
rsa_private_key_file=$dir/ftps.key
CONF
  setsid /usr/sbin/vsftpd "$dir/$1.conf" </dev/null >>"$dir/$1.log" 2>&1 &
  echo $! > "$dir/$1.pid"
}
vsftpd_conf vsftpd "$FTP_PORT" NO
vsftpd_conf vsftpd-implicit "$FTPS_IMPLICIT_PORT" YES

cat > "$dir/sshd_config" <<CONF
Port $SFTP_PORT
ListenAddress 127.0.0.1
HostKey $dir/ssh_host_ed25519_key
PidFile $dir/sshd.pid
UsePAM no
PasswordAuthentication yes
KbdInteractiveAuthentication no
PubkeyAuthentication no
PermitRootLogin no
AllowUsers $FTP_TEST_USER
StrictModes no
Subsystem sftp internal-sftp -d "$dir/root"
CONF
mkdir -p /run/sshd
/usr/sbin/sshd -f "$dir/sshd_config" -E "$dir/sshd.log"

for port in "$FTP_PORT" "$FTPS_IMPLICIT_PORT" "$SFTP_PORT"; do  # wait until each listens
  for _ in $(seq 50); do (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null && break; sleep 0.1; done
  (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null || { echo "no server on port $port; see $dir/*.log" >&2; exit 1; }
done
