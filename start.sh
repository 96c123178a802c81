#!/bin/bash
# Starts the program on the current display. Builds it when a source is newer than its exe,
# with the FMOD stand-in (stubs/fmod), writes the host game's placeholder media archives with
# stubs/hostmedia into .hostmedia/ (ignored by git), in the archive folder MainForm.Initialize
# appends to the install folder, when they are missing or older than their sources, and points
# the registry value InstallPath at .hostmedia/ through MONO_REGISTRY_PATH.
# Without a display: xvfb-run -a -s "-screen 0 1024x768x24" ./start.sh
set -e
cd "$(dirname "$0")"
root=$(pwd)
src=001_CratesandBarrels/src
out=$src/bin/Release
exe=$out/CratesandBarrels.exe
host=$root/.hostmedia
generator=stubs/hostmedia/bin/Release/HostMedia.exe

if [ -z "$DISPLAY" ]; then
    echo "start.sh: no display; run it as: xvfb-run -a -s \"-screen 0 1024x768x24\" ./start.sh" >&2
    exit 1
fi

# newer_than FILE DIR...: prints a source file under DIR newer than FILE (or something when FILE is missing)
newer_than() {
    local target=$1
    shift
    if [ ! -f "$target" ]; then echo "$target"; return; fi
    find "$@" -newer "$target" -type f -not -path '*/bin/*' -not -path '*/obj/*' \
        \( -name '*.vb' -o -name '*.vbproj' -o -name '*.resx' -o -name '*.config' -o -name '*.c' \) -print -quit
}

if [ -n "$(newer_than "$exe" $src 002_MFCore/src stubs/DirectX stubs/fmod)" ]; then
    dotnet build $src/CratesandBarrels.vbproj -nologo -v q
fi

if [ -n "$(newer_than "$generator" stubs/hostmedia)" ]; then
    dotnet build stubs/hostmedia/HostMedia.vbproj -nologo -v q
fi

# The archive folder is the one MainForm.Initialize appends to the install folder.
archivedir=$(grep -o 'installDirectory & "\\[^"]*\\"' $src/MainForm.vb | head -n 1 | sed 's/^installDirectory & "\\//; s/\\"$//')
archives="$host/$archivedir"

regenerate=""
for archive in "source materials.gcf" "source models.gcf" "source sounds.gcf"; do
    a="$archives/$archive"
    if [ ! -f "$a" ] || [ "$generator" -nt "$a" ] || [ "$src/config/config.cfg" -nt "$a" ] || \
       [ -n "$(find $src/levels -name '*.vmf' -newer "$a" -print -quit 2>/dev/null)" ]; then
        regenerate=yes
    fi
done
if [ -n "$regenerate" ]; then
    mono "$generator" "$archives" "$src/config/config.cfg" "$src/levels"
fi

# The registry key is the one MainForm.Initialize reads; Mono keeps each key as a lower-case
# folder under LocalMachine with its values in values.xml.
key=$(grep -o 'GetValue("HKEY_LOCAL_MACHINE\\[^"]*"' $src/MainForm.vb | head -n 1 | sed 's/^GetValue("HKEY_LOCAL_MACHINE\\//; s/"$//')
keydir="$host/registry/LocalMachine/$(echo "$key" | tr '\\' '/' | tr '[:upper:]' '[:lower:]')"
mkdir -p "$keydir"
value=$(printf '%s' "$host" | sed 's/&/\&amp;/g; s/</\&lt;/g; s/>/\&gt;/g')
printf '<values><value name="InstallPath" type="string">%s</value></values>\n' "$value" > "$keydir/values.xml"
export MONO_REGISTRY_PATH="$host/registry"

# The archive readers keep their directory cache in the install folder's cache folder.
mkdir -p $src/cache

export MONO_IOMAP=all
# The program finds its install folder two levels above the working folder.
cd $out
exec mono CratesandBarrels.exe "$@"
