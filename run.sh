#!/usr/bin/env bash
# The project's one entry point: ./run.sh test | start | stop (see README.md).
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
site=$root/.site
export MONO_IOMAP=all

install() {
    local missing=()
    for p in mono-complete mono-fastcgi-server4 nginx-light mariadb-server; do
        dpkg -s "$p" >/dev/null 2>&1 || missing+=("$p")
    done
    if [ ${#missing[@]} -gt 0 ]; then
        apt-get update -qq
        DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${missing[@]}" >/dev/null
    fi
}

database() {
    service mariadb start >/dev/null
    mysql -e "CREATE DATABASE IF NOT EXISTS nuntio; CREATE USER IF NOT EXISTS 'nuntio'@'localhost' IDENTIFIED BY 'nuntio'; GRANT ALL ON nuntio.* TO 'nuntio'@'localhost';"
    mysql nuntio < "$root/src/Nuntio.Content.sql"
    mysql nuntio < "$root/stubs/site/host.sql"
}

build() {
    dotnet build "$root/tests/Tests.vbproj" -nologo -v q
}

case "${1:-}" in
    test)
        install; database; build
        dotnet test "$root/tests/Tests.vbproj" --no-build -nologo
        ;;
    *) echo "usage: $0 test|start|stop" >&2; exit 2 ;;
esac
