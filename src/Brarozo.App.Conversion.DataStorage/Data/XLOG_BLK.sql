-- XLOG_BLK.MDB (DataLocation): Earnie's blank company log file, copied to <nnnn>LOG.MDB beside each new
-- <nnnn>DATA.MDB. The conversion only copies it and deletes it again with a failed company, so it holds no
-- table; VACUUM makes sqlite3 write the empty database file.
VACUUM;
