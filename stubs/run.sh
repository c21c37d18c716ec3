#!/usr/bin/env bash
# Runs COMMAND with the stand-in servers (stubs/Servers) on this machine: it starts them, then runs the
# command in a private mount namespace where stubs/hosts stands for /etc/hosts, with SSL_CERT_FILE trusting
# the servers' certificate beside the system's. Nothing on the machine itself changes. What the servers
# receive is kept in $SERVERS_DATA (a new temporary folder unless it is set).
set -e
here=$(cd "$(dirname "$0")" && pwd)
export SERVERS_DATA=${SERVERS_DATA:-$(mktemp -d)}
rm -f "$SERVERS_DATA/ready"
dotnet build "$here/Servers/Servers.csproj" -o "$SERVERS_DATA/bin" -v q -nologo >/dev/null
dotnet "$SERVERS_DATA/bin/Servers.dll" "$SERVERS_DATA" >"$SERVERS_DATA/servers.log" 2>&1 &
servers=$!
trap 'kill $servers 2>/dev/null' EXIT
for _ in $(seq 300); do
  [ -e "$SERVERS_DATA/ready" ] && break
  kill -0 $servers 2>/dev/null || { echo "the stand-in servers did not start" >&2; exit 1; }
  sleep 0.1
done
[ -e "$SERVERS_DATA/ready" ] || { echo "the stand-in servers did not start in time" >&2; exit 1; }
cat /etc/ssl/certs/ca-certificates.crt "$SERVERS_DATA/servers.pem" > "$SERVERS_DATA/trusted.pem"
export SSL_CERT_FILE="$SERVERS_DATA/trusted.pem"
unshare -m sh -c 'mount --bind "$0" /etc/hosts && exec "$@"' "$here/hosts" "$@"
