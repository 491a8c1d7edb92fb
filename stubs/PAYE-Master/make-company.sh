#!/usr/bin/env bash
# Stand-in for a PAYE-Master company file PMnnn.DTA (an SQLite file, see stubs/JetOleDb): makes <file>, or
# remakes its tables in place, from the values given (PMCompany.sql), with no employee.
# Usage: make-company.sh <file> <version> <stat finalised 1|0> <NI finalised 1|0> <tax finalised 1|0>
#                        <ceased trading yyyymmdd, or ""> <year end weekly> <2-weekly> <4-weekly> <monthly>
#                        [<company name> <tax office number> <tax reference>]
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
. "$here/../param.sh"
mkdir -p "$(dirname "$1")"
{ param @version "$2"; param @stat "$3"; param @ni "$4"; param @tax "$5"; param @ceased "$6"
  param @w "$7"; param @f2 "$8"; param @f4 "$9"; param @m "${10}"
  param @coname "${11-}"; param @taxoffice "${12-}"; param @taxref "${13-}"
  echo ".read '$here/PMCompany.sql'"
} | sqlite3 -bail "$1"
