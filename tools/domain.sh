#!/usr/bin/env bash
# Runs a command as this machine's place in the directory's domain (tools/directory.env) wants it:
# in a mount and UTS namespace of its own where the NIS domain name, which Mono reports as the
# computer's DNS domain, is $FENRIREX_AD_DOMAIN, and where "localhost" is named
# dc1.$FENRIREX_AD_DOMAIN (Mono's computer FQDN), the computer object the directory that
# tools/directory.sh runs already holds for this machine. The other lines of /etc/hosts are kept,
# those naming localhost aside (one address for it). The rest of the machine keeps its names. As root.
#   tools/domain.sh COMMAND [ARGS...]
set -euo pipefail
source "$(dirname "$0")/env.sh"
mkdir -p "$FENRIREX_RUN"
hosts=$(printf '127.0.0.1\tdc1.%s localhost\n' "$FENRIREX_AD_DOMAIN"; grep -vw localhost /etc/hosts || true)
# Written in place, never replaced: a namespace started earlier keeps it mounted.
[ "$(cat "$FENRIREX_RUN/hosts" 2>/dev/null)" = "$hosts" ] || echo "$hosts" >"$FENRIREX_RUN/hosts"
exec unshare --mount --uts --propagation private sh -c 'mount --bind "$1" /etc/hosts && domainname "$2" && shift 2 && exec "$@"' \
  domain "$FENRIREX_RUN/hosts" "$FENRIREX_AD_DOMAIN" "$@"
