#!/bin/sh
# Stand-in for the Windows Installer setup of daltaRa (Setup.msi / setup.exe), which has no host
# here. It lays down <drive>/daltaRa/Current as the main program (004 BackupService) and the
# restore tool (029 priveTor) read it: MsiVersion.txt holding the program's version (taken from
# the built daltaRaApp.exe.manifest, whose version the 027 project sets), placeholder installer
# files, and 029's build, which Restore starts from there.
# Run once after the build, from the repository root: sh stubs/Installer/install.sh
set -e
app=src/daltaRa/bin/Debug
restore=src/priveTor/bin/Debug
current=/daltaRa/Current

# The version as GetVersionFromManifest reads it: the assemblyIdentity line after <entryPoint>.
version=$(sed -n '/<entryPoint>/{n;s/.* version="\([^"]*\)".*/\1/p;q}' "$app/daltaRaApp.exe.manifest")
[ -n "$version" ] || { echo "no version in $app/daltaRaApp.exe.manifest: build first" >&2; exit 1; }

mkdir -p "$current"
printf '%s' "$version" > "$current/MsiVersion.txt"
echo "placeholder for the daltaRa $version Windows Installer package" > "$current/Setup.msi"
echo "placeholder for the daltaRa $version setup program" > "$current/setup.exe"
cp "$restore"/*.exe "$restore"/*.exe.config "$restore"/*.dll "$current/"
echo "daltaRa $version laid down in $current"
