#!/bin/sh
# Installs the stand-ins into a folder that holds TellaRo.exe (the program's or the tests'):
# builds the C stand-ins under the names of the DLLs they replace, copies the ini, oscdimg.exe
# and the blank placeholders there, and merges the dllmap entries into TellaRo.exe.config.
set -e
here=$(cd "$(dirname "$0")" && pwd)
dir=$(cd "$1" && pwd)
mkdir -p "$dir/RecoverDVD"
for lib in kernel32 user32 RecoveryDVDLang HiddenMount discvrfy PowerBurner rcdio LogonStart RecoverDVD/abrtexpt; do
    gcc -shared -fPIC -O2 -o "$dir/$lib.dll" "$here/$(basename $lib).c"
done
cp "$here/RecoveryDVDLang.ini" "$here/oscdimg.exe" "$dir/"
chmod +x "$dir/BurnHelper.exe"
for f in rcdio.sys rcdio64.sys WinpeRestore.exe abrtcomp.dll abrthpttn.dll abrtimg.dll abrtmgr.dll oledlg.dll ssd_script.txt ssd_active.txt; do
    case $f in rcdio*) f=$dir/$f ;; *) f=$dir/RecoverDVD/$f ;; esac
    [ -e "$f" ] || : > "$f"
done
config=$dir/TellaRo.exe.config
sed -i '/<dllmap /d; s#</configuration>#  <dllmap dll="kernel32.dll" target="'"$dir"'/kernel32.dll" />\
  <dllmap dll="Kernel32.dll" target="'"$dir"'/kernel32.dll" />\
  <dllmap dll="user32.dll" target="'"$dir"'/user32.dll" />\
  <dllmap dll="\\RecoverDVD\\abrtexpt.dll" target="'"$dir"'/RecoverDVD/abrtexpt.dll" />\
  <dllmap dll="C:\\windows\\system32\\LogonStart.dll" target="'"$dir"'/LogonStart.dll" />\
</configuration>#' "$config"
