#!/usr/bin/env bash
# The sample Earnie and PAYE-Master data (stand-ins, see Earnie/ and PAYE-Master/) that the README's start
# uses, made into the program's folder: Earnie/Central.Dat with admin password "admin" and no licence, and
# PAYE-Master/PMSystem.DTA listing six companies: 001 passes every check, 002 is not finalised, 003 has an
# old data version, 004's file is missing, 005 has ceased trading, 006's pay frequencies are in two tax years
# (it passes the checks of Select All, which does not ask about that, and has one employee paid monthly).
# 001 has three employees paid monthly or weekly in 2024/25 so far, with their FPS, an EPS and an EYU, and a detail
# of each kind add-detail.sh knows: pay codes, departments, the company's bank, pension contact, auto-enrolment
# settings, NEST (password 'Alpha#Nest24' held encrypted) and a group personal pension fund, NEST groups, pension
# file outputs, employment allowance, apprenticeship levy months; employees' personal details, banks, rates,
# standing pay, a student loan and a DEA, NEST pensions, qualifying days and a paternity leave half paid.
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
detail() { "$here/PAYE-Master/add-detail.sh" "$pm/PM001.DTA" "$@"; }
detail PAY 11 "Overtime x1.5" A 1 1 1 0 1.5;  detail PAY 12 "Car Benefit" A 1 0 0 0 0
detail PAY 13 "Union Subs" D 0 0 0 0 0;       detail PAY 14 "Payroll Giving" D 0 1 0 0 0
detail PAY 15 "Weekend Overtime" A 1 1 1 0 2; detail PAY 16 UNUSED A 1 1 0 0 0
detail DEPT 1 Administration; detail DEPT 2 Sales; detail DEPT 3 UNUSED
detail BANK 30-96-26 "Lloyds Bank" "31 Queen Street, Cardiff CF10 2AG" 11223344 "ALPHA PAYROLL" "" 1
detail AUTH 1 "DWP Debt Management"
detail CONTACT "Jane Powell" "Unit 4 Harbour Court" Cardiff "CF10 4AA" "United Kingdom" "029 2049 0000" \
    pensions@alpha-trading.example "Jane Powell"
detail PENSION 1 2015-02-01 3 2024-02-01 2021-02-01 EMP004567891 1 14 1 0 1
detail FUND 1 NEST 1 EMP004567891 alpha.payroll QWxwaGEjTmVzdDI0 1 2 "Eligible Jobholder" Monthly Default
detail FUND 2 "Aviva GPP" 0 GPP-88213 alpha.gpp Aviva-GPP-2024 0 2 "" "" ""
detail NEST group 1 "All staff"; detail NEST source 1 "Monthly payroll"
detail OUTPUT category 1 "Eligible Jobholder"; detail OUTPUT category 2 "Non-eligible Jobholder"
detail OUTPUT workergroup 1 Default; detail OUTPUT paygroup 1 Monthly
detail ALLOWANCE 1 1645.95 3354.05
detail LEVY 0 15000 6100 0 6100 0 6550 0
detail DETAILS 1 M M 19880304 20190304 1 403.85
detail EMPBANK 1 20-45-77 43156728 "D J HUGHES" "Barclays Bank" "Cardiff Queen Street"
detail VAR 1 13 0 0 12.50
detail ATTACH 1 1 0 "" 20240710 0 0 0 0 0 0 1
detail AUTOPEN 1 1 N 5 3 297.00 178.20
detail AE 1 1 1 2019-06-04 "" 1 1 1 1 1
detail QUALPAT 1 0111110
detail ABSENCE 1 1 3 2024-06-24 2024-06-23 576.92 184.03 2 1
detail DETAILS 2 F S 20020610 20210906 2 0
detail RATE 2 H 12 30
detail EMPBANK 2 40-35-34 71829304 "C MORGAN" "HSBC UK Bank" "Cardiff City Centre"
detail VAR 2 11 1 1.5 10 15 1 0 2.5
detail ATTACH 2 11 1 DEA0012345 20240710 1200 0 1200 0 1 1 0
detail AUTOPEN 2 1 N 5 3 192.00 115.20
detail AE 2 2 1 "" 2022-01-10 1 1 2 1 1
detail QUALPAT 2 0111100
detail DETAILS 3 M S 20050301 20230904 2 90.00
"$here/PAYE-Master/make-company.sh" "$pm/PM002.DTA" 01.14 1 0 1 "" 2025 0 0 2025
"$here/PAYE-Master/make-company.sh" "$pm/PM003.DTA" 01.12 1 1 1 "" 0 0 0 2025
rm -f "$pm/PM004.DTA"
"$here/PAYE-Master/make-company.sh" "$pm/PM005.DTA" 01.14 1 1 1 20240930 0 0 0 2025
"$here/PAYE-Master/make-company.sh" "$pm/PM006.DTA" 01.14 1 1 1 "" 2024 0 0 2025
"$here/PAYE-Master/add-employee.sh" "$pm/PM006.DTA" 1 Grace Walsh QQ445566D A M 2100 230.40 3
"$here/PAYE-Master/make-company-list.sh" "$pm/PMSystem.DTA" \
    001 "Alpha Trading Ltd" "$pm/PM001.DTA"  002 "Bravo Services" "$pm/PM002.DTA" \
    003 "Charlie & Sons" "$pm/PM003.DTA"     004 "Delta Stores" "$pm/PM004.DTA" \
    005 "Echo Foods" "$pm/PM005.DTA"         006 "Foxtrot O'Neill" "$pm/PM006.DTA"
