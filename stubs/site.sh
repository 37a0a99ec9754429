#!/usr/bin/env bash
# Stand-in for the mod's download site: makes this machine answer https://downloads.example/ and
# https://prereq.example/ (the addresses in src/Form1.vb) with Debian's nginx-light on 127.0.0.1:443.
# It serves stubs/.site/www, built from the samples in stubs/site: the mod info line, the mod package
# (zipped from site/mod), the prerequisite (zipped from site/prereq) and ICSharpCode.SharpZipLib.dll
# from the restored SharpZipLib package. Needs root, nginx-light and ca-certificates-mono.
set -euo pipefail
stubs=$(cd "$(dirname "$0")" && pwd)
run=$stubs/.site
www=$run/www
names="downloads.example prereq.example"

[ -f "$run/nginx.pid" ] && nginx -p "$run" -c "$run/nginx.conf" -s stop 2>/dev/null && sleep 1 || true
rm -rf "$run"
mkdir -p "$www" "$run/logs"
cp "$stubs/site/FieldViewer1.2.5.txt" "$www/"
(cd "$stubs/site/mod" && python3 -m zipfile -c "$www/FieldViewer1.2.5.zip" class mods resources minecraft)
(cd "$stubs/site/prereq" && python3 -m zipfile -c "$www/ModLoader.zip" class)
dotnet restore "$stubs/../src/FieldViewerModInstaller.vbproj" >/dev/null
cp "${NUGET_PACKAGES:-$HOME/.nuget/packages}/sharpziplib/1.4.2/lib/netstandard2.0/ICSharpCode.SharpZipLib.dll" "$www/"

cert=/usr/local/share/ca-certificates/fieldviewer-site.crt
key=/etc/ssl/private/fieldviewer-site.key
if [ ! -f "$cert" ] || [ ! -f "$key" ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=downloads.example" \
    -addext "subjectAltName=DNS:downloads.example,DNS:prereq.example" -addext "basicConstraints=critical,CA:TRUE" \
    -keyout "$key" -out "$cert" 2>/dev/null
  update-ca-certificates >/dev/null 2>&1
fi
grep -q "downloads.example" /etc/hosts || echo "127.0.0.1 $names" >> /etc/hosts

cat > "$run/nginx.conf" <<CONF
user root;
pid $run/nginx.pid;
error_log $run/logs/error.log;
events {}
http {
  access_log $run/logs/access.log;
  server {
    listen 127.0.0.1:443 ssl;
    server_name $names;
    ssl_certificate $cert;
    ssl_certificate_key $key;
    root $www;
  }
}
CONF
nginx -p "$run" -c "$run/nginx.conf"
