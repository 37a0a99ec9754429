#!/usr/bin/env bash
# Builds and starts the installer under Mono with the stand-ins of stubs/: the mod's download site,
# Minecraft's minecraft.jar (laid when missing) and the C: drive (C:/Minecraft_Backup in the working directory).
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
bash "$here/stubs/site.sh"
dotnet build "$here/src/FieldViewerModInstaller.vbproj" -nologo -v q
out=$here/src/bin/Debug/net48
jar=${XDG_CONFIG_HOME:-$HOME/.config}/.minecraft/bin/minecraft.jar
if [ ! -f "$jar" ]; then
  mkdir -p "$(dirname "$jar")"
  (cd "$here/stubs/minecraft" && python3 -m zipfile -c "$jar" *)
fi
mkdir -p "$out/C:/Minecraft_Backup"
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :99 -screen 0 1024x768x24 >/dev/null 2>&1 &
  export DISPLAY=:99
  sleep 1
fi
cd "$out"
MONO_IOMAP=all exec mono FieldViewerModInstaller.exe
