-- Stand-in for a PAYE-Master company file PMnnn.DTA: the company record that the conversion's checks read.
-- Parameters as make-company.sh takes them. Run by make-company.sh.
DROP TABLE IF EXISTS Company;
CREATE TABLE Company (
    Version TEXT(5),              -- data version, e.g. 01.14
    StatFinalised YESNO,          -- year end finalised for statutory payments, NI and tax (1 or 0)
    NIFinalised YESNO,
    TaxFinalised YESNO,
    CeasedTradingDate TEXT(8),    -- yyyymmdd, empty while trading
    PEndYearEndW LONG,            -- tax year end of each pay frequency: weekly, 2-weekly, 4-weekly,
    PEndYearEnd2 LONG,            -- monthly (0: frequency not used)
    PEndYearEnd4 LONG,
    PEndYearEndM LONG);
INSERT INTO Company VALUES (@version, @stat, @ni, @tax, @ceased, @w, @f2, @f4, @m);
