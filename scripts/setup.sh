#!/usr/bin/env bash
# Installs what the suite needs on a fresh Debian machine and restores its NuGet packages.
set -euo pipefail
cd "$(dirname "$0")/.."
if ! command -v mono >/dev/null || ! command -v fastcgi-mono-server4 >/dev/null || ! command -v nginx >/dev/null \
    || ! command -v mariadbd >/dev/null \
    || ! command -v mono-service >/dev/null || ! /usr/bin/python3 -c 'import pyftpdlib' 2>/dev/null; then
    apt-get update -q
    DEBIAN_FRONTEND=noninteractive apt-get install -y -q \
        mono-complete mono-fastcgi-server4 nginx-light mono-4.0-service mariadb-server python3-pyftpdlib
fi
dotnet restore Suite.slnx
