#!/usr/bin/env bash
# Stand-in for the device: lays out a sample USB stick (/HardDisk) and flash (/NorFlash), which
# the updater reaches as \HardDisk\ and \NorFlash\ under MONO_IOMAP=all. Run as root.
set -e
rm -rf /HardDisk /NorFlash
mkdir -p "/HardDisk/nk/Orion nCompass/Data/Screens" /NorFlash/nk/init "/NorFlash/nk/Orion nCompass" \
  /NorFlash/StartUp /NorFlash/Desktop
echo "new runtime" > "/HardDisk/nk/Orion nCompass/nCompass.exe"
echo "config" > "/HardDisk/nk/Orion nCompass/nCompass.cfg"
echo "screen" > "/HardDisk/nk/Orion nCompass/Data/Screens/main.scr"
echo "readme" > /HardDisk/nk/readme.txt
for f in nCompassRun.lnk _.exe HideTaskbar.exe "VNC Start.lnk"; do echo "$f" > "/NorFlash/nk/init/$f"; done
echo "old runtime" > "/NorFlash/nk/Orion nCompass/old.exe"
echo "[.ShellClassInfo]" > /NorFlash/StartUp/desktop.ini
echo "other" > /NorFlash/StartUp/other.lnk
# The device's file system ignores case; the updater also names nk\Init and Startup.
ln -s init /NorFlash/nk/Init
ln -s StartUp /NorFlash/Startup
