-- Stand-in for PAYE-Master's company list: a table of its companies with the path of each company file.
-- Run by make-company-list.sh, which adds the rows.
DROP TABLE IF EXISTS Companies;
CREATE TABLE Companies (CompanyID TEXT(3), CompanyName TEXT(40), filepath TEXT(255));
