#!/bin/sh
# Points CaldaZa's helpers at this machine's programs, through the Windows registry values they read
# (Mono keeps HKLM under /etc/mono/registry/LocalMachine; run as root):
#   HKLM\SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\chrome.exe (CChromeHelper) -> chromium.sh
#   HKLM\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\GPL Ghostscript <version> (CGhostHelper)
#     UninstallString -> ghostscript\uninstgs.exe, so the helper runs ghostscript\bin\gswin64c.exe (it
#     cuts the value at its last backslash, as on Windows; MONO_IOMAP=all maps the backslashes)
# Needs Debian's chromium and ghostscript for real conversions.
set -e
here=$(cd "$(dirname "$0")" && pwd)
root=/etc/mono/registry/LocalMachine/software/microsoft/windows/currentversion
put() { mkdir -p "$root/$1"; printf '<values>\n<value name="%s"\ntype="string">%s</value>\n</values>\n' "$2" "$3" > "$root/$1/values.xml"; }
put "app paths/chrome.exe" "" "$here/chromium.sh"
gsver=$(gs --version 2>/dev/null || echo 10.0)
put "uninstall/gpl ghostscript $gsver" "UninstallString" "$here/ghostscript\\uninstgs.exe"
