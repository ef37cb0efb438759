#!/bin/bash
# Starts the program: installs Mono if missing, brings the database up and loads it (scripts/db.sh),
# builds everything and serves Web/ through the IIS stand-in on http://127.0.0.1:${PORT:-8080}/.
set -e
cd "$(dirname "$0")/.."

bash scripts/setup.sh
mkdir -p /tmp/obrivia-mail
exec mono bin/WebHost/OBRIVIA.WebHost.exe Web "${PORT:-8080}"
