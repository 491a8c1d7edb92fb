#!/usr/bin/env bash
# Stand-in for Earnie's central file Central.Dat (an SQLite file, see stubs/JetOleDb): makes <file>, or
# remakes its tables in place, with the admin password given, no licence and no company (Central.sql).
# Usage: make-central.sh <file> <admin password>
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
. "$here/../param.sh"
mkdir -p "$(dirname "$1")"
{ param @password "$2"; echo ".read '$here/Central.sql'"; } | sqlite3 -bail "$1"
