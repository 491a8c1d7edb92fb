#!/usr/bin/env bash
# Stand-in for PAYE-Master's company list (an SQLite file, see stubs/JetOleDb): makes <file>, or remakes
# its table in place (PMSystem.sql), with one row for each company given.
# Usage: make-company-list.sh <file> [<company id, e.g. 001> <company name> <company file path>]...
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
. "$here/../param.sh"
file=$1; shift
mkdir -p "$(dirname "$file")"
{ echo ".read '$here/PMSystem.sql'"
  while (($# >= 3)); do
    param @id "$1"; param @name "$2"; param @path "$3"; shift 3
    echo "INSERT INTO Companies VALUES (@id, @name, @path);"
  done
} | sqlite3 -bail "$file"
