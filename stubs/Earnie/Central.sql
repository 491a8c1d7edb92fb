-- Stand-in for Earnie's central file Central.Dat: only what the conversion reads and writes there.
-- Parameter: @password, the admin password. Run by make-central.sh.
DROP TABLE IF EXISTS Users;
DROP TABLE IF EXISTS Licence;
DROP TABLE IF EXISTS Companies;
-- Earnie's users; user 1 is the admin, whose password the conversion's log-in asks for.
CREATE TABLE Users (UserID LONG, UserName TEXT(20), Password TEXT(20));
INSERT INTO Users VALUES (1, 'ADMIN', @password);
-- The licence record: how many companies Earnie may hold. No licence here.
CREATE TABLE Licence (MaxCompanies SHORT);
INSERT INTO Licence VALUES (0);
-- Earnie's company register, empty: no company converted yet.
CREATE TABLE Companies (ID LONG, FullName TEXT(60), DataFileLocation TEXT(255));
