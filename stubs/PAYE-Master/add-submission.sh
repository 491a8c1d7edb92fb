#!/usr/bin/env bash
# Stand-in for a PAYE-Master company file PMnnn.DTA made by make-company.sh: adds one accepted EPS or EYU of
# the company's current year (PMSubmission.sql); FPS come with the employees (add-employee.sh).
# Usage: add-submission.sh <file> EPS <tax month 1-12> <employment allowance -1|0|1>
#        add-submission.sh <file> EYU <employee no> <taxable pay> <tax>
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
. "$here/../param.sh"
{ param @kind "$2"; param @a "$3"; param @b "$4"; param @c "${5-}"
  echo ".read '$here/PMSubmission.sql'"
} | sqlite3 -bail "$1"
