#!/bin/sh
# Launcher for this machine's Chromium (Debian package chromium), registered as chrome.exe for
# CaldaZa's CChromeHelper by register.sh. It adds what headless Chromium needs here: no sandbox when
# run as root, and no background connections on a machine without network. Paths the helper writes the
# Windows way are turned into this machine's paths (backslashes to slashes). --silent-launch is
# dropped: with it Debian's Chromium never loads the page and never exits.
for a do
  shift
  [ "$a" = "--silent-launch" ] && continue
  set -- "$@" "$(printf '%s' "$a" | tr '\\' '/')"
done
exec /usr/bin/chromium --no-sandbox --disable-dev-shm-usage --no-first-run --disable-background-networking \
  --disable-component-update --disable-sync "$@"
