Imports System.Data.OleDb
Imports Brarozo.App.Conversion.ExceptionHandler
Imports Brarozo.App.Conversion.DAL
Imports Brarozo.App.Conversion.Common
Imports Brarozo.App.Conversion.Common.DataUtilities

Partial Public Class ComplexTypes
    Implements IFlow

    ''' <summary>
    ''' Scans rows in order and returns the Rate of the first row whose EmployeeNo matches, so later
    ''' duplicates are ignored. No match gives 0, and any cast failure, such as a DBNull EmployeeNo
    ''' or Rate, is logged and also gives 0, so a zero result cannot tell these cases apart.
    ''' </summary>
    Private Function FindEmployeeRate(ByVal IPPData As DataTable, ByVal EmployeeNo As Integer) As Decimal
        Dim ReturnRate As Decimal = 0

        Try
            For Each IPPRow As DataRow In IPPData.Rows
                If CInt(IPPRow("EmployeeNo")) = EmployeeNo Then
                    ReturnRate = CDec(IPPRow("Rate"))
                    Exit For
                End If
            Next

            Return ReturnRate

        Catch poEX As Exception
            ExceptionLogger.LogException(poEX)
            Return Decimal.Zero
        End Try
    End Function

    ''' <summary>
    ''' Returns the FieldDescName text from the first row whose FieldIDName column equals FieldNo,
    ''' cut to 50 characters, so a 60-character description keeps only its first 50. No match
    ''' returns an empty string, while a failed cast or a missing column is logged and returns "Not
    ''' Known".
    ''' </summary>
    Private Function FindDescription(ByVal PMData As DataTable, _
                                     ByVal FieldNo As Integer, _
                                     ByVal FieldIDName As String, _
                                     ByVal FieldDescName As String) As String
        Dim Description As String = ""

        Try
            For Each PMRow As DataRow In PMData.Rows
                If CInt(PMRow(FieldIDName)) = FieldNo Then
                    Description = PMRow(FieldDescName).ToString()
                    If Description.Length > 50 Then
                        Description = Left(Description, 50)
                    End If
                    Exit For
                End If
            Next

            Return Description

        Catch poEX As Exception
            ExceptionLogger.LogException(poEX)
            Return "Not Known"
        End Try
    End Function

    ''' <summary>
    ''' Uses the same first-match scan as FindDescription but returns the flag column through
    ''' GetSafeBoolean; no match and any failure both give False.
    ''' </summary>
    Private Function FindEarningsFlag(ByVal PMData As DataTable, _
                                     ByVal FieldNo As Integer, _
                                     ByVal FieldIDName As String, _
                                     ByVal FieldFlagName As String) As Boolean
        Try
            For Each PMRow As DataRow In PMData.Rows
                If CInt(PMRow(FieldIDName)) = FieldNo Then

                    Return GetSafeBoolean(PMRow(FieldFlagName))

                End If
            Next

            Return False

        Catch poEX As Exception
            ExceptionLogger.LogException(poEX)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps an overtime factor to its wording by exact Decimal equality, so 1.3333, 1.333 and 1.33
    ''' all read as time and third, but 1.33333 does not.
    ''' </summary>
    Private Function FindFactorNarr(ByVal FactorValue As Decimal) As String
        Select Case FactorValue
            Case 1.25D
                Return "Time & Quarter"
            Case 1.3333D, 1.333D, 1.33D
                Return "Time & Third"
            Case 1.5D
                Return "Time & Half"
            Case 2
                Return "Double Time"
            Case 3
                Return "Triple Time"
            Case Else
                ' Unlisted factors fall back to the number with four decimals; the ## part drops a
                ' leading zero, so 1.75 gives "1.7500" and 0.5 gives ".5000".
                Return Format(FactorValue, "##.0000")
        End Select

    End Function

    ''' <summary>
    ''' Returns the text as it is: the data layer hands text values to the SQL as parameters, not
    ''' inside quoted literals, so no quote is doubled; O'Neil stays O'Neil.
    ''' </summary>
    Private Function SafeSQL(ByVal OriginalSQL As String) As String
        Return OriginalSQL
    End Function

    Private Function GetEmployeeNo(ByVal EmployeeCode As String) As Integer
        ' The code is trimmed before the lookup, so " A12 " finds the row keyed "A12". An unknown
        ' code leaves codeRow as Nothing, and the next line then throws.
        Dim codeRow As DataRow = Me.m_EmployeeIDs.Rows.Find(EmployeeCode.Trim())
        Dim idText As String = codeRow("EmployeeNo").ToString()

        ' Val reads leading digits and stops at the first other character, so "12A" gives 12, and
        ' text with no leading number gives 0.
        Return CInt(Val(idText))
    End Function

    ''' <summary>
    ''' Fills the pension output category, worker group, pay group names and contributions ceased
    ''' date for one employee from the PM database. Each name is looked up only when its stored id
    ''' is above zero, so an id of 0 leaves that ByRef argument as the caller passed it. Any
    ''' exception is logged, and the outputs not yet set are likewise left as they were.
    ''' </summary>
    Private Sub GetPensionFileOutputs(ByVal EmployeeNumber As Integer, _
                                      ByRef Category As String, _
                                      ByRef WorkerGroup As String, _
                                      ByRef PayGroup As String, _
                                      ByRef contribCeaseDate As Date)
        Dim sbBase As System.Text.StringBuilder = New System.Text.StringBuilder()
        Dim PMCommand As New System.Data.OleDb.OleDbCommand()

        Try
            ' One connection serves all the reads below and is closed in the Finally block whether
            ' or not a step fails.
            PMCommand.Connection = OpenPMConnection()
            Dim intCategory As Integer
            Dim intWorkerGroup As Integer
            Dim intPayGroup As Integer

            ' The three ids and the date are read from EMP3 for this employee before any lookup,
            ' so the cease date is set even when every id is 0.
            intCategory = GetSafeInt(GetFieldValueFromTable(PMCommand, "WPRPenOutputCategory", "EMP3", EmployeeNumber))
            intWorkerGroup = GetSafeInt(GetFieldValueFromTable(PMCommand, "WPRPenOutputWorkerGroup", "EMP3", EmployeeNumber))
            intPayGroup = GetSafeInt(GetFieldValueFromTable(PMCommand, "WPRPenOutputPayGroup", "EMP3", EmployeeNumber))

            contribCeaseDate = GetSafeDateTime(GetDateFieldValueFromTable(PMCommand, "WPRContributionsCeased", "EMP3", EmployeeNumber))

            If intCategory > 0 Then
                sbBase = New System.Text.StringBuilder()
                sbBase.Append("SELECT [OutputCategory] ")
                sbBase.Append("FROM WPROutputCategories ")
                ' The id is an Integer, so concatenating it puts only digits into the statement.
                sbBase.Append("WHERE [Id] = " & intCategory)

                PMCommand.CommandText = sbBase.ToString()

                ' ExecuteScalar returns the first column of the first row, or Nothing when no row
                ' matches, and that result goes to GetSafeString.
                Category = GetSafeString(PMCommand.ExecuteScalar())
            End If

            If intWorkerGroup > 0 Then
                sbBase = New System.Text.StringBuilder()
                sbBase.Append("SELECT [WorkerGroup] ")
                sbBase.Append("FROM WPROutputWorkerGroups ")
                sbBase.Append("WHERE [Id] = " & intWorkerGroup)

                PMCommand.CommandText = sbBase.ToString()

                WorkerGroup = GetSafeString(PMCommand.ExecuteScalar())
            End If

            If intPayGroup > 0 Then
                sbBase = New System.Text.StringBuilder()
                sbBase.Append("SELECT [PayGroup] ")
                sbBase.Append("FROM WPROutputPayGroups ")
                sbBase.Append("WHERE [Id] = " & intPayGroup)

                PMCommand.CommandText = sbBase.ToString()

                PayGroup = GetSafeString(PMCommand.ExecuteScalar())
            End If

        Catch ex As Exception
            ExceptionLogger.LogException(ex)
        Finally
            closePMConnection(PMCommand.Connection)
        End Try
    End Sub

#Region " Properties "
    ''' <summary>
    ''' Used as the company name in every CompletedStage event raised by stageCompletion; Processing
    ''' sets it to the PM company name.
    ''' </summary>
    Public Property ConversionCompanyName() As String
        Get
            Return m_ConversionCompanyName
        End Get
        Set(ByVal value As String)
            m_ConversionCompanyName = value
        End Set
    End Property

    ''' <summary>
    ''' Each table property reads and writes its backing field directly, for example DepartmentTable
    ''' uses m_CompanyDepartmentTable, so changes made through a returned table are seen by this
    ''' instance too.
    ''' </summary>
    Public Property EmployeePaymentsTable() As Hashtable
        Get
            Return m_EmployeePaymentsTable
        End Get
        Set(ByVal value As Hashtable)
            m_EmployeePaymentsTable = value
        End Set
    End Property

    Public Property DepartmentTable() As Hashtable
        Get
            Return m_CompanyDepartmentTable
        End Get
        Set(ByVal value As Hashtable)
            m_CompanyDepartmentTable = value
        End Set
    End Property

    Public Property CompanyBankTable() As Hashtable
        Get
            Return m_CompanyBankTable
        End Get
        Set(ByVal value As Hashtable)
            m_CompanyBankTable = value
        End Set
    End Property

    Public Property StudentLoanTable() As Hashtable
        Get
            Return m_StudentLoansTable
        End Get
        Set(ByVal value As Hashtable)
            m_StudentLoansTable = value
        End Set
    End Property

    Public Property AttachmentsTable() As Hashtable
        Get
            Return m_EmpAttachmentsTable
        End Get
        Set(ByVal value As Hashtable)
            m_EmpAttachmentsTable = value
        End Set
    End Property

    Public Property NIEarningsTable() As Hashtable
        Get
            Return m_EarningsTable
        End Get
        Set(ByVal value As Hashtable)
            m_EarningsTable = value
        End Set
    End Property

    Public Property EmployeeWPRTable() As Hashtable
        Get
            Return m_EmployeeWPRHashTable
        End Get
        Set(ByVal value As Hashtable)
            m_EmployeeWPRHashTable = value
        End Set
    End Property

    Public Property EmployeesTable() As Hashtable
        Get
            Return m_EmployeesTable
        End Get
        Set(ByVal value As Hashtable)
            m_EmployeesTable = value
        End Set
    End Property

    Public Property EmployeeStdRatesTable() As Hashtable
        Get
            Return m_EmployeeStdRatesTable
        End Get
        Set(ByVal value As Hashtable)
            m_EmployeeStdRatesTable = value
        End Set
    End Property

    Public Property CompanyTable() As Hashtable
        Get
            Return m_CompanyTable
        End Get
        Set(ByVal value As Hashtable)
            m_CompanyTable = value
        End Set
    End Property

    Public Property CompCompTable() As Hashtable
        Get
            Return m_CompCompTable
        End Get
        Set(ByVal value As Hashtable)
            m_CompCompTable = value
        End Set
    End Property

    Public Property QualifyingPatternTable() As System.Collections.Hashtable
        Get
            Return Me.m_QPatternTable
        End Get
        Set(ByVal value As System.Collections.Hashtable)
            Me.m_QPatternTable = value
        End Set
    End Property
#End Region

#Region "IFlow Implementation"
    '----------------------------------------
    ' Implementation of IFlow
    ' Shared Properties
    '----------------------------------------
    Public Property CurrentStatus() As ConversionFlowStatuses Implements IFlow.CurrentStatus
        Get
            Return m_CurrentStatus
        End Get
        Set(ByVal value As ConversionFlowStatuses)
            m_CurrentStatus = value
        End Set
    End Property

    Public Property DALService() As ServiceBusiness Implements IFlow.DALService
        Get
            Return m_DALService
        End Get
        Set(ByVal value As ServiceBusiness)
            m_DALService = value
        End Set
    End Property

    ''' <summary>
    ''' Processing sets this to the new IPP company number as four digits, so 42 becomes "0042".
    ''' </summary>
    Public Property Company() As String
        Get
            Return m_Company
        End Get
        Set(ByVal value As String)
            m_Company = value
        End Set
    End Property

    ''' <summary>
    ''' Processing copies both locations from the simple-types stage before calling Initialise.
    ''' </summary>
    Public Property PMDBLocation() As String
        Get
            Return m_PMDBLocation
        End Get
        Set(ByVal value As String)
            m_PMDBLocation = value
        End Set
    End Property

    Public Property IPPDBLocation() As String
        Get
            Return m_IPPDBLocation
        End Get
        Set(ByVal value As String)
            m_IPPDBLocation = value
        End Set
    End Property

    '----------------------------------------
    ' Shared Events
    '----------------------------------------

    ''' <summary>
    ''' Handlers receive the stage result, company name, stage key and full status table through
    ''' ConversionEventArgs.
    ''' </summary>
    Public Delegate Sub CompletedStageEventHandler(ByVal sender As Object, ByVal e As ConversionEventArgs)

    '----------------------------------------
    ' Shared Methods
    '----------------------------------------
    Private Sub stageCompletion(ByVal stage As String)
        ' CBool of a missing key gives False, because the Hashtable returns Nothing for it. The
        ' m_Statuses reference itself is passed, so listeners see later updates to it.
        RaiseEvent CompletedStage(Me, New ConversionEventArgs(CBool(m_Statuses(stage)),
                                                Me.m_ConversionCompanyName, stage, m_Statuses))
    End Sub

#End Region

End Class
