#!/bin/sh
# Makes a sample devices folder for the stand-ins (see shared stand-ins contract) and the
# installer's registry values in MONO_REGISTRY_PATH: disk 0 with its hidden partition 0, writer E
# with a blank disc, the dmi names and the reminder's logon entry. InstallDir is PROGRAMDIR.
# Usage: sample-devices.sh DEVICES PROGRAMDIR
set -e
here=$(cd "$(dirname "$0")" && pwd)
dev=$1
rm -rf "$dev"
mkdir -p "$dev/drives/E" "$dev/dmi" "$dev/startup" "$dev/tree/ghost" "$dev/disk0.part0/boot" "$dev/disk0.part0/efi/boot" "$dev/disk0.part0/sources"
head -c 4M /dev/urandom > "$dev/disk0.img"
: > "$dev/drives/E/disc"
echo "Sample Notebook" > "$dev/dmi/product_name"
echo "Sample Board" > "$dev/dmi/board_name"
: > "$dev/startup/AIRecoveryRemind"
part=$dev/disk0.part0
echo "recovery image" > "$part/briveria.wim"
echo "boot manager" > "$part/BOOTMGR"
cp "$here/imagex.exe" "$part/imagex.exe"
head -c 2048 /dev/zero > "$part/boot/etfsboot.com"
echo "Windows PE" > "$dev/tree/readme.txt"
wimlib-imagex capture "$dev/tree" "$part/sources/boot.wim" "Boot" > /dev/null
rm -rf "$dev/tree"
reg="$MONO_REGISTRY_PATH/LocalMachine/software/briveria/ai recovery"
mkdir -p "$reg"
printf '<values>\n<value name="InstallReboot" type="int">1</value>\n<value name="InstallDir" type="string">%s/</value>\n</values>\n' "$(cd "$2" && pwd)" > "$reg/values.xml"
