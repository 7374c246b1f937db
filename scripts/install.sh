#!/usr/bin/env bash
# Installs the Debian packages that SSPR needs to build, test and run (as root, or through sudo).
# The .NET SDK (dotnet) that builds the projects is not a Debian package and must already be there.
set -euo pipefail

pkgs=(mono-complete mono-devel mariadb-server nginx-light mono-fastcgi-server4 python3-aiosmtpd openssl libjs-jquery)

missing=()
for p in "${pkgs[@]}"; do
  dpkg-query -W -f='${Status}' "$p" 2>/dev/null | grep -q "install ok installed" || missing+=("$p")
done

as_root() { if [ "$(id -u)" -eq 0 ]; then "$@"; else sudo "$@"; fi; }

if ((${#missing[@]})); then
  as_root apt-get update
  as_root env DEBIAN_FRONTEND=noninteractive apt-get install -y "${missing[@]}"
fi

command -v dotnet >/dev/null || { echo "install.sh: the .NET SDK (dotnet) is missing" >&2; exit 1; }
