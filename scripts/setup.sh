#!/bin/bash
# What the test and start commands share: installs Mono if missing, brings the database up and
# loads it (scripts/db.sh, which installs PostgreSQL if missing) and builds everything.
set -e
cd "$(dirname "$0")/.."

if ! command -v mono >/dev/null; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y mono-complete
fi
bash scripts/db.sh
dotnet build OBRIVIA.slnx -v q -nologo
