#!/bin/sh
# Launcher for this machine's Chromium (Debian package chromium), registered as chrome.exe for
# CaldaZa's CChromeHelper by register.sh. It adds what headless Chromium needs here: no sandbox when
# run as root, and no background connections on a machine without network.
exec /usr/bin/chromium --no-sandbox --disable-dev-shm-usage --no-first-run --disable-background-networking \
  --disable-component-update --disable-sync "$@"
