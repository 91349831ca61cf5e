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
    dotnet build "$root/tests/Tests.vbproj" -nologo -v q -clp:ErrorsOnly
    dotnet build "$root/stubs/VBCompiler/VBCompiler.vbproj" -nologo -v q -clp:ErrorsOnly
}

# The site: the stand-in host's files, every dll in bin, the module under /Desktopmodules.
layout() {
    local module=$site/Desktopmodules/Nuntio.Content
    mkdir -p "$site/bin" "$site/run" "$site/Portals/0" "$module"
    cp -r "$root"/stubs/site/{web.config,Default.aspx,Container.ascx,images,Admin} "$site/"
    cp "$root"/stubs/VBCompiler/bin/Debug/net48/*.dll "$site/bin/"
    cp "$root"/src/bin/Debug/net48/*.dll "$site/bin/"
    tar -C "$root/src" -c --exclude=bin --exclude=obj --exclude='*.vb' --exclude='*.vbproj' --exclude='*.sql' . | tar -C "$module" -x
}

stop() {
    for p in nginx mono; do
        [ -f "$site/run/$p.pid" ] || continue
        local pid; pid=$(cat "$site/run/$p.pid")
        kill "$pid" 2>/dev/null || true
        for _ in $(seq 20); do kill -0 "$pid" 2>/dev/null || break; sleep 0.5; done
        kill -9 "$pid" 2>/dev/null || true
        rm -f "$site/run/$p.pid"
    done
}

start() {
    install; database; build; stop; layout
    setsid nohup fastcgi-mono-server4 /applications=/:"$site" /socket=tcp:127.0.0.1:9123 \
        >"$site/run/mono.log" 2>&1 < /dev/null & echo $! > "$site/run/mono.pid"
    sed "s#SITE#$site#g; s#FASTCGI#127.0.0.1:9123#" "$root/stubs/site/nginx.conf" > "$site/run/nginx.conf"
    nginx -c "$site/run/nginx.conf"
    for _ in $(seq 180); do
        curl -sf -o /dev/null http://127.0.0.1:8080/Default.aspx && { echo "site: http://127.0.0.1:8080/Default.aspx"; return; }
        sleep 1
    done
    echo "the site did not answer; see $site/run/mono.log" >&2; return 1
}

case "${1:-}" in
    test)
        start
        trap stop EXIT
        dotnet test "$root/tests/Tests.vbproj" --no-build -nologo
        ;;
    start) start ;;
    stop) stop ;;
    *) echo "usage: $0 test|start|stop" >&2; exit 2 ;;
esac
