#!/usr/bin/env bash
# Builds the service and the lab system's stand-in, then serves src/ on 127.0.0.1:${PORT:-8080} until stopped:
# Mono's FastCGI server on 127.0.0.1:9000 behind nginx.
set -e
cd "$(dirname "$0")"
dotnet build stubs && dotnet build src
MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 &
trap "kill $!" EXIT
sed "s/8080/${PORT:-8080}/" nginx.conf > src/obj/nginx.conf
nginx -p "$PWD" -c "$PWD/src/obj/nginx.conf"
