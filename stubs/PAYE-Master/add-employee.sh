#!/usr/bin/env bash
# Stand-in for a PAYE-Master company file PMnnn.DTA made by make-company.sh: adds one employee with pay history
# and the FPS of each period paid (PMEmployee.sql). Periods 0: an employee not yet paid. A last value of 0
# leaves the employee without the EMP3 row that PAYE-Master sometimes failed to write.
# Usage: add-employee.sh <file> <employee no> <forename> <surname> <NI number> <NI letter> <pay frequency M|W>
#                        <gross pay a period> <tax a period> <periods paid> [<EMP3 row 1|0, default 1>]
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
. "$here/../param.sh"
{ param @empno "$2"; param @forename "$3"; param @surname "$4"; param @nino "$5"; param @letter "$6"
  param @freq "$7"; param @pay "$8"; param @tax "$9"; param @periods "${10}"; param @emp3 "${11-1}"
  echo ".read '$here/PMEmployee.sql'"
} | sqlite3 -bail "$1"
