Option Strict On

''' <summary>
''' Carries one data request into the service layer and its results back out. InputData holds the
''' cached SQL definition key, the company number, an optional table whose column names can supply
''' the entity list, and the criteria lists. OutputData receives the result table, a map from column
''' name to first-row value, the affected-row count and the error state. Each class has a CleanUp
''' that empties its collections and drops its references, which leaves those members Nothing until
''' they are assigned again.
''' </summary>
Public Class InputData
    Private m_DataRequirement As String = ""
    Private m_Company As String = ""
    ''' <summary>
    ''' Only the column names of this table are read by the service layer, and only when the cached
    ''' definition has no entity list of its own.
    ''' </summary>
    Private m_DataTable As DataTable
    Private m_CriteriaEntities As ArrayList
    Private m_CriteriaConditions As ArrayList
    Private m_CriteriaValues As ArrayList

    ''' <summary>
    ''' Disposes the input table and empties the criteria lists. Company becomes Nothing, so a later
    ''' request must set it again before the service reads its Length.
    ''' </summary>
    Public Sub CleanUp()
        m_DataRequirement = Nothing
        m_Company = Nothing

        If Not m_DataTable Is Nothing Then
            m_DataTable.Dispose()
            m_DataTable = Nothing
        End If
        If Not m_CriteriaEntities Is Nothing Then
            m_CriteriaEntities.Clear()
            m_CriteriaEntities = Nothing
        End If
        If Not m_CriteriaConditions Is Nothing Then
            m_CriteriaConditions.Clear()
            m_CriteriaConditions = Nothing
        End If
        If Not m_CriteriaValues Is Nothing Then
            m_CriteriaValues.Clear()
            m_CriteriaValues = Nothing
        End If
    End Sub

    Public Property Company() As String
        Get
            Return m_Company
        End Get
        Set(ByVal Value As String)
            m_Company = Value
        End Set
    End Property

    Public Property DataRequirement() As String
        Get
            Return m_DataRequirement
        End Get
        Set(ByVal Value As String)
            m_DataRequirement = Value
        End Set
    End Property

    Public Property DataTable() As DataTable
        Get
            Return m_DataTable
        End Get
        Set(ByVal Value As DataTable)
            m_DataTable = Value
        End Set
    End Property

    Public Property CriteriaEntities() As ArrayList
        Get
            Return m_CriteriaEntities
        End Get
        Set(ByVal Value As ArrayList)
            m_CriteriaEntities = Value
        End Set
    End Property

    Public Property CriteriaConditions() As ArrayList
        Get
            Return m_CriteriaConditions
        End Get
        Set(ByVal Value As ArrayList)
            m_CriteriaConditions = Value
        End Set
    End Property

    Public Property CriteriaValues() As ArrayList
        Get
            Return m_CriteriaValues
        End Get
        Set(ByVal Value As ArrayList)
            m_CriteriaValues = Value
        End Set
    End Property

End Class

Public Class OutputData
    ''' <summary>
    ''' Maps each result column name to the first row's value as a string, and is filled only by a
    ''' SELECT that returns rows.
    ''' </summary>
    Private m_DataCollection As Hashtable
    Private m_DataTable As DataTable
    ''' <summary>
    ''' Set only by INSERT, UPDATE and DELETE requests.
    ''' </summary>
    Private m_RecordsAffected As Integer
    Private m_InError As Boolean = False
    Private m_ErrorDesc As String = ""

    ''' <summary>
    ''' If either field is already Nothing, Clear throws and the empty Catch swallows it, but
    ''' Finally still drops both references. The table is cleared, not disposed.
    ''' </summary>
    Public Sub CleanUp()
        Try
            m_DataCollection.Clear()
            m_DataTable.Clear()
        Catch
        Finally
            m_DataCollection = Nothing
            m_DataTable = Nothing
        End Try
    End Sub

    Public Property DataCollection() As Hashtable
        Get
            Return m_DataCollection
        End Get
        Set(ByVal Value As Hashtable)
            m_DataCollection = Value
        End Set
    End Property

    Public Property DataTable() As DataTable
        Get
            Return m_DataTable
        End Get
        Set(ByVal Value As DataTable)
            m_DataTable = Value
        End Set
    End Property

    Public Property RecordsAffected() As Integer
        Get
            Return m_RecordsAffected
        End Get
        Set(ByVal Value As Integer)
            m_RecordsAffected = Value
        End Set
    End Property

    Public Property InError() As Boolean
        Get
            Return m_InError
        End Get
        Set(ByVal Value As Boolean)
            m_InError = Value
        End Set
    End Property

    Public Property ErrorDesc() As String
        Get
            Return m_ErrorDesc
        End Get
        Set(ByVal Value As String)
            m_ErrorDesc = Value
        End Set
    End Property

End Class
