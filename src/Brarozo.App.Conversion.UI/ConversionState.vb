''' <summary>
''' The stages of the company selection and progress forms. Main waits while a form's state is
''' below Started and goes on only at Started, so the closing outcomes lie above it.
''' </summary>
Public Enum ConversionState
    Null = 0
    Initialised = 1
    Loaded = 2
    Started = 3
    Cancelled = 4
    Closing = 5
End Enum
