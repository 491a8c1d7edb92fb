#!/usr/bin/env bash
# The sample Earnie and PAYE-Master data (stand-ins, see Earnie/ and PAYE-Master/) that the README's start
# uses, made into the program's folder: Earnie/Central.Dat with admin password "admin" and no licence, and
# PAYE-Master/PMSystem.DTA listing six companies: 001 passes every check, 002 is not finalised, 003 has an
# old data version, 004's file is missing, 005 has ceased trading, 006's pay frequencies are in two tax years.
# 001 has three employees paid monthly or weekly in 2024/25 so far, with their FPS, an EPS and an EYU.
# Usage: make-sample.sh <program folder>
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
mkdir -p "$1"
pm=$(cd "$1" && pwd)/PAYE-Master
"$here/Earnie/make-central.sh" "$1/Earnie/Central.Dat" admin
"$here/PAYE-Master/make-company.sh" "$pm/PM001.DTA" 01.14 1 1 1 "" 2025 0 0 2025 "Alpha Trading Ltd" 123 AB45678
"$here/PAYE-Master/add-employee.sh" "$pm/PM001.DTA" 1 David Hughes QQ123456C A M 2500 290.40 3
"$here/PAYE-Master/add-employee.sh" "$pm/PM001.DTA" 2 Chloe Morgan QQ654321A A M 1800 150.40 3
"$here/PAYE-Master/add-employee.sh" "$pm/PM001.DTA" 3 Rhys Evans QQ112233B A W 450 41.60 13
"$here/PAYE-Master/add-submission.sh" "$pm/PM001.DTA" EPS 1 1
"$here/PAYE-Master/add-submission.sh" "$pm/PM001.DTA" EYU 1 100 20
"$here/PAYE-Master/make-company.sh" "$pm/PM002.DTA" 01.14 1 0 1 "" 2025 0 0 2025
"$here/PAYE-Master/make-company.sh" "$pm/PM003.DTA" 01.12 1 1 1 "" 0 0 0 2025
rm -f "$pm/PM004.DTA"
"$here/PAYE-Master/make-company.sh" "$pm/PM005.DTA" 01.14 1 1 1 20240930 0 0 0 2025
"$here/PAYE-Master/make-company.sh" "$pm/PM006.DTA" 01.14 1 1 1 "" 2024 0 0 2025
"$here/PAYE-Master/make-company-list.sh" "$pm/PMSystem.DTA" \
    001 "Alpha Trading Ltd" "$pm/PM001.DTA"  002 "Bravo Services" "$pm/PM002.DTA" \
    003 "Charlie & Sons" "$pm/PM003.DTA"     004 "Delta Stores" "$pm/PM004.DTA" \
    005 "Echo Foods" "$pm/PM005.DTA"         006 "Foxtrot O'Neill" "$pm/PM006.DTA"
