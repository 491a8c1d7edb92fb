''' <summary>
''' Carries one stage's outcome to CompletedStage and TypeStageComplete handlers: the Boolean
''' result, the company name, the stage key and the table of all stage statuses.
''' </summary>
Public Class ConversionEventArgs
    Inherits EventArgs

#Region " Member variables "
    Private m_ConversionResult As Boolean
    Private m_CompanyName As String
    Private m_StageDescription As String
    Private m_Stages As Hashtable
#End Region

#Region " Constructors "
    ''' <summary>
    ''' Stores the stages argument by reference, so later changes to that Hashtable show through
    ''' Stages; a Nothing argument stays Nothing.
    ''' </summary>
    Public Sub New(ByVal conversionResult As Boolean, ByVal companyName As String, ByVal stageDescription As String, ByVal stages As Hashtable)
        m_ConversionResult = conversionResult
        m_Stages = stages
        m_CompanyName = companyName
        m_StageDescription = stageDescription
    End Sub
#End Region

#Region " Properties "
    ''' <summary>
    ''' Settable after construction; Processing reuses one instance and overwrites this value for
    ''' each company.
    ''' </summary>
    Public Property ConversionResult() As Boolean
        Get
            Return m_ConversionResult
        End Get
        Set(ByVal value As Boolean)
            m_ConversionResult = value
        End Set
    End Property

    Public Property Stages() As Hashtable
        Get
            Return m_Stages
        End Get
        Set(ByVal value As Hashtable)
            m_Stages = value
        End Set
    End Property

    Public Property CompanyName() As String
        Get
            Return m_CompanyName
        End Get
        Set(ByVal value As String)
            m_CompanyName = value
        End Set
    End Property

    Public Property StageDescription() As String
        Get
            Return m_StageDescription
        End Get
        Set(ByVal value As String)
            m_StageDescription = value
        End Set
    End Property
#End Region
End Class
