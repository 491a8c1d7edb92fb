# Helper for the stand-in scripts here (not a stand-in itself): `param @name value` prints the sqlite3
# line that binds the SQL parameter @name to the text value, quoted so that any text stands as it is.
# Columns declared LONG or YESNO take the text as a number.
param() { local v=${2//\'/\'\'}; v=${v//\\/\\\\}; printf '.parameter set %s "'\''%s'\''"\n' "$1" "${v//\"/\\\"}"; }
