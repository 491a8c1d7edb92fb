''' <summary>
''' Names the columns of a company selection, numbered from zero in declared order.
''' </summary>
Public Enum CompanySelectionColumns
    CompanyName
    PMDataLocation
    CompanyExists
    Version
    Finalised
    IPPDataLocation
    Convert
    ID
    AllInSameTaxYear
    CeasedTradingDate
End Enum
