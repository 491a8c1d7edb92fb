''' <summary>
''' Declares the contract of a conversion flow, whose status values start at one, and the possible
''' outcomes of a login attempt.
''' </summary>
Public Enum ConversionFlowStatuses
    Started = 1
    Processing = 2
    Completed = 3
End Enum
Public Interface IFlow

    Sub Initialise(ByVal nextCompany As Integer)
    Function Process() As Boolean
    Function Validate() As Boolean
    Sub CleanUp()
    Property CurrentStatus() As ConversionFlowStatuses
    ' DAL Service to use for the current flow actions
    Property DALService() As Brarozo.App.Conversion.DAL.ServiceBusiness


End Interface
''' <summary>
''' Values start at zero, so an unassigned LoginResult reads as Failure.
''' </summary>
Public Enum LoginResult As Integer
    Failure
    Success
    [Error]
    TooManyAttempts
    NotEnoughLicences
End Enum
