-- Meta.mdb (DataLocation): where each data source type of ConversionDAL.xml is, and the conversion's own
-- tables. The build makes the SQLite file from this script (see stubs/JetOleDb for the column types).

-- One row for each DataSourceType other than a company's own file (PM or DATA with a company). In
-- Connection, "..\" stands for DataLocation, for PM for the program's folder; CENTRAL is always Earnie's
-- Central.Dat in the common folder.
CREATE TABLE DataSourceMappings (File TEXT(20), AccessType TEXT(10), Connection TEXT(255), HasMany YESNO);
INSERT INTO DataSourceMappings VALUES
    ('CENTRAL', 'Write', 'Provider=Microsoft.Jet.OLEDB.4.0;Data Source=..\Central.Dat;', 0),
    ('PM', 'Read', 'Provider=Microsoft.Jet.OLEDB.4.0;Data Source=..\PAYE-Master\PMSystem.DTA;', 0),
    ('CONVERSION', 'Write', 'Provider=Microsoft.Jet.OLEDB.4.0;Data Source=..\Meta.mdb;', 0);

-- The PAYE-Master companies as the company selection lists them, each with its checks; refilled at each
-- listing. Convert marks the companies selected for conversion.
CREATE TABLE CompanyLocations (ID LONG, CompanyName TEXT(60), PMDataLocation TEXT(255), CompanyExists YESNO,
    IPPDataLocation TEXT(255), Finalised YESNO, Convert YESNO, Version TEXT(5), AllInSameTaxYear YESNO,
    CeasedTradingDate TEXT(10));

-- The result of each conversion stage of each company, for the summary. Details is True or False.
CREATE TABLE ConversionStatus (ID INTEGER PRIMARY KEY AUTOINCREMENT, CompanyName TEXT(60), Status TEXT(100),
    Details TEXT(5));
