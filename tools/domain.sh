#!/usr/bin/env bash
# Runs a command as this machine's place in the directory's domain (tools/directory.env) wants it:
# in a mount and UTS namespace of its own where the NIS domain name, which Mono reports as the
# computer's DNS domain, is $FENRIREX_AD_DOMAIN, and where "localhost" is named
# dc1.$FENRIREX_AD_DOMAIN (Mono's computer FQDN), the computer object the directory that
# tools/directory.sh runs already holds for this machine; the rest of /etc/hosts is kept. The rest of
# the machine keeps its names. As root.
#   tools/domain.sh COMMAND [ARGS...]
set -euo pipefail
source "$(dirname "$0")/env.sh"
mkdir -p "$FENRIREX_RUN"
line=$(printf '127.0.0.1\tdc1.%s localhost' "$FENRIREX_AD_DOMAIN")
# A new file each time: a namespace started earlier keeps the one it has mounted.
{ echo "$line"; grep -vxF "$line" /etc/hosts || true; } >"$FENRIREX_RUN/hosts.new"
mv "$FENRIREX_RUN/hosts.new" "$FENRIREX_RUN/hosts"
exec unshare --mount --uts --propagation private sh -c 'mount --bind "$1" /etc/hosts && domainname "$2" && shift 2 && exec "$@"' \
  domain "$FENRIREX_RUN/hosts" "$FENRIREX_AD_DOMAIN" "$@"
