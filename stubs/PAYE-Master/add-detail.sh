#!/usr/bin/env bash
# Stand-in for a PAYE-Master company file PMnnn.DTA made by make-company.sh: adds one detail of the payroll
# (PMDetail.sql) of the kind given, from its values (dates yyyy-mm-dd, text dates yyyymmdd, '' for none):
#   PAY <pay code> <description> <A|D> <taxable 1|0> <NIable 1|0> <qualifying 1|0> <pensionable 1|0> <rate factor>
#   DEPT <department no> <name>                AUTH <authority no> <name>
#   BANK <sort code> <bank> <bank address> <account no> <reference 1> <reference 2> <in the EPS 1|0>
#   CONTACT <pension contact> <address 1> <address 2> <postcode> <country> <telephone> <email> <signatory>
#   PENSION <fund> <staging date> <postponement months> <re-enrolment date> <previous re-enrolment date>
#           <NEST employer ref> <NEST contributions frequency 1-4> <opt-out reminder days> <send NEST file 1|0>
#           <withhold contributions 1|0> <auto-enrolment wizard done 1|0>
#   FUND <fund no> <name> <output file 0-8> <scheme ref> <online user> <password> <password encrypted 1|0>
#        <contribution pension type> <output category> <pay group> <worker group>
#   NEST <group|source> <no> <description>     OUTPUT <category|workergroup|paygroup> <id> <name>
#   ALLOWANCE <employment allowance claimed -1|0|1> <set against employer's NI so far> <left>
#   LEVY <levy payer 1|0> <allowance for the year> [<a month's pay bill> <its levy>]...
# and of an employee:
#   DETAILS <employee no> <sex M|F> <marital status> <born yyyymmdd> <joined yyyymmdd> <department> <holiday pay TD>
#   RATE <employee no> <A annual salary|W weekly salary|H hourly> <pay rate> <standard hours>
#   EMPBANK <employee no> <sort code> <account no> <account name> <bank> <branch>   (paid by BACS)
#   VAR <employee no> [<pay code> <hours 1|0> <rate factor, 0 the code's> <amount or hours>]...   (standing pay)
#   ATTACH <employee no> <type> <authority> <reference> <start yyyymmdd> <original amount> <to deduct a period>
#          <remaining> <deducted to date> <percentage 1|0> <DEA rate 1|2> <student loan plan>
#   AUTOPEN <employee no> <fund> <scheme type N|SH|SS> <employee's %> <employer's %> <employee's TD> <employer's TD>
#   AE <employee no> <worker status> <fund> <enrolled date> <opted-in date> <NEST group> <NEST payment source>
#      <output category> <worker group> <pay group>
#   QUALPAT <employee no> <qualifying days Sunday to Saturday, e.g. 0111110>
#   ABSENCE <employee no> <absence no> <type 1-4|6|7> <first day> <expected week> <average weekly pay>
#           <weekly pay> <weeks> <weeks paid so far>
# Usage: add-detail.sh <file> <kind> <values>...
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
. "$here/../param.sh"
file=$1 kind=$2; shift 2
{ param @kind "$kind"
  for ((i = 1; i <= 61; i++)); do param "@v$i" "${!i-0}"; done
  echo ".read '$here/PMDetail.sql'"
} | sqlite3 -bail "$file"
