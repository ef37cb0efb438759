#!/bin/bash
# Starts the program: installs Mono if missing, brings the database up and loads it (scripts/db.sh),
# builds everything, starts the outside services' stand-ins that web.config points at (Microsoft Graph
# on 127.0.0.1:5081, SMTP on 127.0.0.1:2525 writing to /tmp/obrivia-mail, the SMS gateway on
# 127.0.0.1:5083, Azure Blob Storage on :5091, Form Recognizer on :5092, Sendinblue on :5093, the push
# service on :5094, Google Translate on :5095, MailChimp on :5096) and serves
# Web/ through the IIS stand-in on http://127.0.0.1:${PORT:-8080}/.
set -e
cd "$(dirname "$0")/.."

bash scripts/setup.sh
mono bin/Services/OBRIVIA.Services.exe http://127.0.0.1:5081/ 2525 /tmp/obrivia-mail http://127.0.0.1:5083/ http://127.0.0.1:5091/ http://127.0.0.1:5092/ http://127.0.0.1:5093/ http://127.0.0.1:5094/ http://127.0.0.1:5095/ http://127.0.0.1:5096/ &
trap 'kill $!' EXIT
mono bin/WebHost/OBRIVIA.WebHost.exe Web "${PORT:-8080}"
