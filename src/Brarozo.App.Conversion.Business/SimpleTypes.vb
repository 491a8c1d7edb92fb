Imports System.Data.OleDb
Imports System.Text
Imports Brarozo.App.Conversion.Common
Imports Brarozo.App.Conversion.ExceptionHandler
Imports Brarozo.App.Conversion.DAL

''' <summary>
''' Converts the payroll data from PAYE-Master to IP-Payroll
''' </summary>
''' <remarks></remarks>
Public Class SimpleTypes
    Implements IFlow

    ''' <summary>
    ''' Lifecycle state read through CurrentStatus. Initialise sets it to Started and Process sets
    ''' it to Processing. Nothing in this class moves it on after that, whatever the outcome.
    ''' </summary>
    Dim m_CurrentStatus As ConversionFlowStatuses
    ''' <summary>
    ''' Every DAL request goes through this service. The code sets InputData.DataRequirement and an
    ''' input table or CurrentRow, then calls ProcessData. The DALService property can swap the
    ''' instance. Whichever instance is held when Initialise runs must already have CurrentRow
    ''' pointing at the company to convert.
    ''' </summary>
    Dim m_DALService As DAL.ServiceBusiness = New DAL.ServiceBusiness
    Dim m_DataItemUsage As DataTable = New DataTable
    ''' <summary>
    ''' Target company number held as text. It prefixes the IPP data file name, so Company "12"
    ''' opens "12DATA.MDB". The company insert converts it with CInt, so it must be numeric.
    ''' Validate stamps it on every status row.
    ''' </summary>
    Dim m_Company As String
    ''' <summary>
    ''' Full path of the PM Access file. It goes straight into the Data Source of the PM connection
    ''' string.
    ''' </summary>
    Dim m_PMDBLocation As String
    ''' <summary>
    ''' Folder that holds the IPP data files. OpenIPPConnection adds a backslash and the company
    ''' file name to it. It is also stored, cut to 255 characters, as the company FileLocation.
    ''' </summary>
    Dim m_IPPDBLocation As String
    ''' <summary>
    ''' Used only as the company name carried by each CompletedStage event.
    ''' </summary>
    Dim m_PMCompanyName As String
    ''' <summary>
    ''' Maps each stage name to a Boolean outcome. The constructor seeds six keys with False.
    ''' Process adds the table-check and RTI keys on first assignment, because setting a Hashtable
    ''' item by key adds a missing key. Process fails if any value is False, and Validate logs every
    ''' entry. Hashtable enumeration does not follow insertion order, so statuses are not logged in
    ''' stage order.
    ''' </summary>
    Dim m_Statuses As Hashtable

#Region "Flow interface methods"

    ''' <summary>
    ''' Releases the two shared OLE DB connections and the two PM data tables. Each resource sits in
    ''' its own Try, so a failure on one is logged and the others are still released. Every field is
    ''' set to Nothing in Finally. After this the open helpers would meet a null connection, so
    ''' CleanUp must be the last call on an instance.
    ''' </summary>
    Public Sub CleanUp() Implements IFlow.CleanUp

        If Not PMCon Is Nothing Then
            Try
                PMCon.Close()

                ' Marks the OLE DB object pool as releasable once its last underlying connection
                ' is released. Calling it after Close lets the pooled handle on the Jet file be
                ' let go.
                OleDb.OleDbConnection.ReleaseObjectPool()

                PMCon.Dispose()
            Catch ex As Exception
                ExceptionLogger.LogException(ex)
            Finally
                PMCon = Nothing
            End Try
        End If

        If Not IPPCon Is Nothing Then
            Try
                IPPCon.Close()

                OleDb.OleDbConnection.ReleaseObjectPool()

                IPPCon.Dispose()
            Catch ex As Exception
                ExceptionLogger.LogException(ex)
            Finally
                IPPCon = Nothing
            End Try
        End If

        ' These tables hold the rows read from PM. Once they are cleared and set to Nothing,
        ' GetOtherAdjustments can no longer see employee data.
        If Not dtPMCompany Is Nothing Then
            Try
                dtPMCompany.Clear()
                dtPMCompany.Dispose()
            Catch ex As Exception
                ExceptionLogger.LogException(ex)
            Finally
                dtPMCompany = Nothing
            End Try
        End If

        If Not dtPMEmployees Is Nothing Then
            Try
                dtPMEmployees.Clear()
                dtPMEmployees.Dispose()
            Catch ex As Exception
                ExceptionLogger.LogException(ex)
            Finally
                dtPMEmployees = Nothing
            End Try
        End If

    End Sub
    ''' <summary>
    ''' Prepares the target. It asks the DAL to create the IPP databases for nextCompany under the
    ''' IPP folder, then registers the company through the three-argument AddIPPCompany, which takes
    ''' the name from the DAL's CurrentRow. Both outcomes are stored in m_Statuses and announced
    ''' through CompletedStage. An exception is logged and swallowed, leaving any unfinished stage
    ''' at its seeded False, so Process will later report failure.
    ''' </summary>
    Public Sub Initialise(ByVal nextCompany As Integer) Implements IFlow.Initialise

        m_CurrentStatus = ConversionFlowStatuses.Started

        Dim tmpStage As String = ""

        With m_DALService
            Try
                'Clear any existing input values
                If Not .InputData.DataTable Is Nothing Then
                    .InputData.DataTable.Clear()
                End If

                tmpStage = "Create New Earnie Company"
                ' The Boolean from CreateIPPDatabases becomes this stage's status directly.
                m_Statuses(tmpStage) = .CreateIPPDatabases(nextCompany, m_IPPDBLocation)

                stageCompletion(tmpStage)

                tmpStage = "Add New Earnie Company"
                ' This three-argument overload registers the company with the DAL. The
                ' parameterless AddIPPCompany, which Process calls later, copies the PM company
                ' details into the new file.
                m_Statuses(tmpStage) = AddIPPCompany(nextCompany, .CurrentRow.Item("CompanyName").ToString, m_IPPDBLocation)

                stageCompletion(tmpStage)
            Catch ex As Exception
                ExceptionLogger.LogException(ex)
            End Try
        End With

    End Sub
    ''' <summary>
    ''' Runs the copy stages in a fixed order, storing each result under its stage key and raising
    ''' CompletedStage after each one. The order matters: the company and employee tables must be
    ''' read before the Add stages use them, and the EMP3 check must come before the employee read.
    ''' There is no Try here, so a ConversionException thrown by a stage ends Process and reaches
    ''' the caller. The return is True only when every status in the table is True, including the
    ''' two set by Initialise.
    ''' </summary>
    Public Function Process() As Boolean Implements IFlow.Process

        Dim flowItem As DictionaryEntry
        Dim result As Boolean = True

        Dim tmpStage As String = ""

        ' Set before any stage runs and not changed at the end, so a finished run still reads as
        ' Processing.
        m_CurrentStatus = ConversionFlowStatuses.Processing

        'Get company
        tmpStage = "Get PAYE-Master Company Simple Types"

        ' A ConversionException from opening the PM file is logged inside GetPMCompany and arrives
        ' here as False, not as an exception.
        m_Statuses(tmpStage) = GetPMCompany()
        stageCompletion(tmpStage)

        'Account for the duff code issue from PAYE-Master
        tmpStage = "PAYE-Master Table Check"

        ' Runs before the employee read so that every EMP row has an EMP3 partner. That read
        ' inner-joins EMP to EMP3, so an employee missing from EMP3 would drop out and never be
        ' converted.
        m_Statuses(tmpStage) = CheckEMP3Table()

        stageCompletion(tmpStage)

        'Get employees
        tmpStage = "Get PAYE-Master Employee Simple Types"
        m_Statuses(tmpStage) = GetPMEmployees()
        stageCompletion(tmpStage)

        'Add Company to IPP
        tmpStage = "Add Earnie Company Simple Types"
        ' Parameterless overload: inserts the PM company details already loaded into dtPMCompany
        ' into the IPP Company table.
        m_Statuses(tmpStage) = AddIPPCompany()
        stageCompletion(tmpStage)

        'Add Employees to IPP
        tmpStage = "Add Earnie Employee Simple Types"
        ' Depends on dtPMEmployees having been filled and null-defaulted by GetPMEmployees in the
        ' stage above.
        m_Statuses(tmpStage) = AddIPPEmployees()
        stageCompletion(tmpStage)

        'Convert RTI data
        tmpStage = "Add RTI Audit Data"
        ' Combines the EPS, FPS and EYU conversions. Of the three, only the FPS part can report
        ' False without throwing.
        m_Statuses(tmpStage) = ConvertRTIdata()
        stageCompletion(tmpStage)

        ' One False is enough to stop the scan, so the unordered Hashtable enumeration does not
        ' change the outcome.
        For Each flowItem In m_Statuses
            If Not CBool(flowItem.Value) Then
                result = False
                Exit For
            End If
        Next

        Return result

    End Function
    ''' <summary>
    ''' Sends every stage status to the DAL under the AddConversionStatus requirement. For each
    ''' entry it replaces the DAL input table with a fresh three-column table holding one row:
    ''' company, stage name, and the status as text ("True" or "False"). It then points CurrentRow
    ''' at that row and calls ProcessData. It does not judge whether stages succeeded; it returns
    ''' True only when every status was passed on without an exception.
    ''' </summary>
    Public Function Validate() As Boolean Implements IFlow.Validate

        Dim flowItem As DictionaryEntry
        Dim validated As Boolean
        Dim currentRow As DataRow
        Dim inputRow As Object()

        Try
            For Each flowItem In m_Statuses
                'Log status in Earnie
                With m_DALService 'Input file
                    With .InputData 'Input table

                        .DataRequirement = "AddConversionStatus"

                        ' A new table for each status means the row loop below sends exactly one
                        ' row. Reusing one table would send every earlier status again on each
                        ' pass.
                        .DataTable = New DataTable("convstatus")
                        .DataTable.Columns.Add("CompanyName", GetType(String))
                        .DataTable.Columns.Add("Status", GetType(String))
                        .DataTable.Columns.Add("Details", GetType(String))

                        'Build the status row
                        inputRow = New Object(2) {}
                        inputRow(0) = m_Company
                        inputRow(1) = flowItem.Key
                        inputRow(2) = flowItem.Value.ToString

                        ' LoadDataRow with True adds the row and accepts it at once, so it is in
                        ' the Unchanged state when handed to the DAL.
                        .DataTable.LoadDataRow(inputRow, True)

                    End With

                    For Each currentRow In .InputData.DataTable.Rows
                        .CurrentRow = currentRow

                        .ProcessData()

                    Next

                End With

            Next

            ' Reached only after every status went through. An exception part-way skips the
            ' remaining statuses, and the method returns False.
            validated = True

        Catch ex As Exception
            ExceptionLogger.LogException(ex)
        End Try

        Return validated

    End Function

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Seeding the status table means a stage that never runs still counts as a failure in Process
    ''' and is still logged by Validate. This covers, for example, the Initialise stages when
    ''' Initialise throws early.
    ''' </summary>
    Public Sub New()
        'Set up value list
        m_Statuses = New Hashtable
        m_Statuses.Add("Create New Earnie Company", False)
        m_Statuses.Add("Add New Earnie Company", False)
        m_Statuses.Add("Get PAYE-Master Company Simple Types", False)
        m_Statuses.Add("Get PAYE-Master Employee Simple Types", False)
        m_Statuses.Add("Add Earnie Company Simple Types", False)
        m_Statuses.Add("Add Earnie Employee Simple Types", False)
    End Sub
#End Region

#Region "Controlling work"

    ''' <summary>
    ''' Raised after each stage. It carries that stage's result, the PM company name, the stage name
    ''' and the whole status table, so a listener can follow progress as the run goes.
    ''' </summary>
    Public Event CompletedStage(ByVal sender As Object, ByVal e As ConversionEventArgs)
    ''' <summary>
    ''' Every stage stores its value before calling this, so the lookup always finds a Boolean to
    ''' convert.
    ''' </summary>
    Private Sub stageCompletion(ByVal stage As String)
        RaiseEvent CompletedStage(Me, New ConversionEventArgs( _
         CBool(m_Statuses.Item(stage)), m_PMCompanyName, stage, m_Statuses))
    End Sub

#End Region

#Region "DB Manipulation"

    ''' <summary>
    ''' Filled by GetPMCompany and GetPMEmployees, and read by the Add stages and
    ''' GetOtherAdjustments. DataAdapter.Fill appends to whatever the table already holds, so a
    ''' second Process run on one instance would read every row twice.
    ''' </summary>
    Dim dtPMCompany As New DataTable
    Dim dtPMEmployees As New DataTable
    ''' <summary>
    ''' One shared connection per database, reused by every query in the class. Each open helper
    ''' first closes the connection if it is open, and that leaves any data reader still reading
    ''' through it unusable.
    ''' </summary>
    Dim PMCon As New OleDb.OleDbConnection()
    Dim IPPCon As New OleDb.OleDbConnection()

    ''' <summary>
    ''' Points the shared PM connection at m_PMDBLocation with the Jet 4.0 provider and a database
    ''' password, then opens it. Any failure, OleDbException or not, is rethrown as a
    ''' ConversionException whose text records the data source, the state and this method. Callers
    ''' catch that type separately so that a failed open is logged while a failed query is thrown.
    ''' </summary>
    Private Function OpenPMConnection() As OleDb.OleDbConnection
        'first check to see in the connection is already open & close if open
        If PMCon.State = ConnectionState.Open Then PMCon.Close()

        'Set up the PAYE-Master connection
        PMCon.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & m_PMDBLocation & ";Jet OLEDB:Database Password=<PM_DB_PASSWORD>;"

        ' The connection string is rebuilt on every call, so a change to PMDBLocation takes effect
        ' at the next open.
        Try
            'Open connection
            PMCon.Open()
        Catch sqlEx As OleDbException
            Dim errString As String = "<Conn:>" & PMCon.DataSource & "<ConnState:>" & PMCon.State & "<CodeArea:>Brarozo.App.Conversion.Business.SimpleTypes: OpenPMConnection()" & "<Exeception:>" & sqlEx.ToString

            Throw New ExceptionHandler.ConversionException(errString)
        Catch ex As Exception
            Dim errString As String = "<Conn:>" & PMCon.DataSource & "<ConnState:>" & PMCon.State & "<CodeArea:>Brarozo.App.Conversion.Business.SimpleTypes: OpenPMConnection()" & "<Exeception:>" & ex.ToString

            Throw New ExceptionHandler.ConversionException(errString)
        End Try

        'return connection
        Return PMCon
    End Function
    ''' <summary>
    ''' Opens the IPP data file named from the IPP folder and the company number, using a Jet
    ''' workgroup system database and user login. The System.mdw path is built by plain
    ''' concatenation with the DataLocation configuration value, so that value must end with a path
    ''' separator. Failures are rethrown as ConversionException in the same way as in the PM helper.
    ''' </summary>
    Private Function OpenIPPConnection() As OleDb.OleDbConnection
        'first check to see in the connection is already open & close if open
        If IPPCon.State = ConnectionState.Open Then IPPCon.Close()

        'Set up the IPP connection
        IPPCon.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & m_IPPDBLocation & "\" & m_Company & "DATA.MDB;Jet OLEDB:System Database=" & Utilities.GetConfigInfo("DataLocation") & "System.mdw;User ID=Earnie;Password=<IPP_DB_PASSWORD>;"

        Try
            'Open connection
            IPPCon.Open()
        Catch sqlEx As OleDbException
            Dim errString As String = "<Conn:>" & IPPCon.DataSource & "<ConnState:>" & IPPCon.State & "<CodeArea:>Brarozo.App.Conversion.Business.SimpleTypes: OpenIPPConnection()" & "<Exeception:>" & sqlEx.ToString

            Throw New ExceptionHandler.ConversionException(errString)
        Catch ex As Exception
            Dim errString As String = "<Conn:>" & IPPCon.DataSource & "<ConnState:>" & IPPCon.State & "<CodeArea:>Brarozo.App.Conversion.Business.SimpleTypes: OpenIPPConnection()" & "<Exeception:>" & ex.ToString

            Throw New ExceptionHandler.ConversionException(errString)
        End Try

        'return connection
        Return IPPCon
    End Function

#Region "PayMaster -> IPP"

#Region "Database Structure Update"

    ''' <summary>
    ''' Recomputes GrossNiableYTD on IPP EmployeeFPSNIRecords from PM NI history. For each historic
    ''' employee, period and letter it builds the IPP period code. It then sums the GrossNiableYTD
    ''' already stored for the same employee and letter in earlier periods of the same year band,
    ''' adds this period's gross NIable pay, and writes the total onto the record at that period.
    ''' Any failure is wrapped with the IPP command's details and thrown.
    ''' </summary>
    Private Sub UpdateNISplitYTDs()
        Dim ErrLocation As String = "Brarozo.App.Conversion.Business.SimpleTypes: UpdateNISplitYTDs()"
        Dim P3Comm As New OleDbCommand
        Dim P3Reader As OleDbDataReader
        Dim sbP3 As New StringBuilder
        Dim GrossNIable As Decimal = 0D

        Dim PermCommand2 As New OleDbCommand
        Dim PermReader As OleDbDataReader
        Dim sbPerm1 As New StringBuilder
        Dim sbPerm2 As New StringBuilder
        Dim NewYTD As Decimal = 0D
        Dim sweepPeriod As Integer
        Dim incPeriod As Short

        Try
            ' The reader positions used below depend on this column order: 0 employee number, 1
            ' pay year, 2 tax period, 3 frequency, 4 NI letter, 5 gross NIable.
            sbP3.Append("SELECT DISTINCT HistoricPayPeriod.[EmployeeNumber], HistoricPayPeriod.[PayYear], HistoricPayPeriod.[PayTaxPeriod], ")
            sbP3.Append("HistoricPayPeriod.[PayFrequency] , HistoricEmployeeNIEarnings.[Letter],HistoricEmployeePeriodNiEarnings.GrossNiable ")
            sbP3.Append("FROM ((HistoricEmployeeNIEarnings ")
            sbP3.Append("INNER JOIN HistoricPayPeriod ON HistoricPayPeriod.ID = HistoricEmployeeNIEarnings.HPPID) ")
            sbP3.Append("INNER JOIN HistoricEmployeePay ON HistoricEmployeePay.HPPID = HistoricEmployeeNIEarnings.HPPID) ")
            sbP3.Append("INNER JOIN HistoricEmployeePeriodNiEarnings on HistoricPayPeriod.Id = HistoricEmployeePeriodNiEarnings.HPPID ")

            ' PM rows stream through the shared PM connection while every IPP query and update
            ' uses the shared IPP connection. The open PM reader therefore never blocks the IPP
            ' work.
            P3Comm.Connection = OpenPMConnection()
            P3Comm.CommandText = sbP3.ToString()
            P3Reader = P3Comm.ExecuteReader()

            PermCommand2.Connection = OpenIPPConnection()

            While P3Reader.Read
                ' Worked example: pay year 2015, frequency "M", period 3 gives (2015 - 1) * 1000 +
                ' 100 + 3 = 2014103. A weekly period 3 of the same year gives 2014003. Year and
                ' period are read as Single and converted with CInt.
                incPeriod = 0

                If P3Reader.GetString(3).Equals("M") Then
                    incPeriod = 100
                End If

                'Work out sweep period
                sweepPeriod = (CInt(P3Reader.GetFloat(1)) - 1) * 1000 + incPeriod + CInt(P3Reader.GetFloat(2))

                'Get gross niable from historic table
                GrossNIable = P3Reader.GetDecimal(5)

                'Get YTD from perms
                sbPerm1.Append("SELECT   IIF(SUM(EmployeeFPSNIRecords.GrossNiableYTD) IS NULL,0,SUM(EmployeeFPSNIRecords.GrossNiableYTD)) AS YTD ")
                sbPerm1.Append("FROM     EmployeeFPSNIRecords ")
                ' The range runs from the start of the band up to, but not including, the current
                ' period. For 2014103 it sums periods 2014100 to 2014102 for the same employee and
                ' letter. IIF turns the NULL sum of an empty range into 0.
                sbPerm1.Append("WHERE    EmployeeFPSNIRecords.PeriodNo < " & sweepPeriod.ToString & " ")
                sbPerm1.Append("AND      EmployeeFPSNIRecords.PeriodNo >= " & (CInt(P3Reader.GetFloat(1).ToString) - 1) * 1000 + incPeriod & " ")
                ' The employee number is joined into the SQL as text, while the NI letter goes in
                ' through the single "?". Jet binds "?" markers by position.
                sbPerm1.Append("AND      EmployeeFPSNIRecords.EmployeeNo = " & P3Reader.GetInt32(0).ToString & " ")
                sbPerm1.Append("AND      EmployeeFPSNIRecords.NILetter = ? ")

                ' The one parameter added here stays on the command and also fills the "?" in the
                ' UPDATE that follows.
                PermCommand2.Parameters.Clear()
                PermCommand2.Parameters.AddWithValue("NILetter", P3Reader.GetString(4))
                PermCommand2.CommandText = sbPerm1.ToString
                PermReader = PermCommand2.ExecuteReader

                ' An aggregate with no GROUP BY always returns one row, so this loop runs once.
                ' Worked example: earlier periods summing 3000.00 plus this period's 1250.00 write
                ' 4250.00.
                While PermReader.Read
                    NewYTD = PermReader.GetDecimal(0) + GrossNIable
                End While

                'Update any permenant records ahead of the historic data.
                sbPerm2.Append("UPDATE   EmployeeFPSNIRecords ")
                sbPerm2.Append("SET      GrossNiableYTD = " & NewYTD.ToString & " ")
                sbPerm2.Append("WHERE    EmployeeFPSNIRecords.PeriodNo = " & sweepPeriod.ToString & " ")
                sbPerm2.Append("AND      EmployeeFPSNIRecords.EmployeeNo = " & P3Reader.GetInt32(0).ToString & " ")
                sbPerm2.Append("AND      EmployeeFPSNIRecords.NILetter = ? ")

                ' Closing and reopening frees the connection from PermReader, which is never
                ' closed. An OLE DB connection serving an open reader can run nothing else until
                ' then.
                PermCommand2.Connection.Close()
                PermCommand2.Connection.Open()

                PermCommand2.CommandText = sbPerm2.ToString
                PermCommand2.ExecuteNonQuery()

                'Clear strings
                sbPerm2.Length = 0
                sbPerm1.Length = 0

                ' Resetting the total keeps one row's figure from carrying into the next historic
                ' row.
                NewYTD = 0D

            End While
        Catch ex As Exception
            ' The wrapped exception reports the IPP command's connection and text, even when the
            ' failure came from the PM side.
            Throw New ExceptionHandler.ConversionException(ex.ToString, ex, PermCommand2.Connection.ConnectionString, PermCommand2.Connection.State.ToString, PermCommand2.CommandText, ErrLocation)
        Finally
            PermCommand2 = Nothing
            P3Comm = Nothing
            P3Reader = Nothing
            PermReader = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' One NI split record collected by SwitchNISplitNumbering. Counter is the key its renumbering
    ''' UPDATE matches on.
    ''' </summary>
    Public Structure EmployeePeriodSplits
        Public EmployeeNo As Integer
        Public PeriodNo As Integer
        Public Counter As Integer
        Public NILetterNo As Integer
    End Structure
    ''' <summary>
    ''' Renumbers NILetterNo on IPP EmployeeFPSNIRecords where an employee has more than one record
    ''' in a period. The select first loads those records, highest Counter first, into a list. The
    ''' reader is closed before any update runs, because both use the same shared connection.
    ''' Records are then numbered 1, 2, 3 within each run of consecutive rows for the same employee,
    ''' and each is updated by its Counter.
    ''' </summary>
    Private Sub SwitchNISplitNumbering()
        Dim ErrLocation As String = "Brarozo.App.Conversion.Business.SimpleTypes: SwitchNISplitNumbering()"
        Dim NILetterNumber As Integer = 1
        Dim PreviousEmployeeNo As Integer = 0
        Dim PermCommand0 As New OleDbCommand
        Dim sbPerm0 As New StringBuilder
        Dim sbPerm1 As New StringBuilder
        Dim ArrPermNILetters As New ArrayList
        Dim strPermNILetter As EmployeePeriodSplits
        Dim PermReader As OleDbDataReader

        Try
            sbPerm1.Append("SELECT EmployeeFPSNIRecords.EmployeeNo, EmployeeFPSNIRecords.PeriodNo, EmployeeFPSNIRecords.NILetterNo, EmployeeFPSNIRecords.Counter ")
            sbPerm1.Append("FROM EmployeeFPSNIRecords  ")
            sbPerm1.Append("WHERE EmployeeFPSNIRecords.PeriodNo ")
            sbPerm1.Append("IN (SELECT EmployeeFPSNIRecords.PeriodNo FROM EmployeeFPSNIRecords ")
            sbPerm1.Append("GROUP BY EmployeeFPSNIRecords.EmployeeNo, EmployeeFPSNIRecords.PeriodNo ")
            ' A record qualifies when its PeriodNo belongs to some employee/period group with more
            ' than one row, and its EmployeeNo belongs to some such group. The two conditions are
            ' tested separately.
            sbPerm1.Append("HAVING (COUNT(EmployeeFPSNIRecords.EmployeeNo) > 1 ) AND (COUNT(EmployeeFPSNIRecords.PeriodNo) > 1)) ")
            sbPerm1.Append("AND ")
            sbPerm1.Append("EmployeeFPSNIRecords.EmployeeNo ")
            sbPerm1.Append("IN (SELECT EmployeeFPSNIRecords.EmployeeNo FROM EmployeeFPSNIRecords ")
            sbPerm1.Append("GROUP BY EmployeeFPSNIRecords.EmployeeNo, EmployeeFPSNIRecords.PeriodNo ")
            sbPerm1.Append("HAVING (COUNT(EmployeeFPSNIRecords.EmployeeNo) > 1 ) AND (COUNT(EmployeeFPSNIRecords.PeriodNo) > 1)) ")
            ' Worked example: Counter 9 and 8 for employee 5, followed by Counter 7 for employee
            ' 6, receive NILetterNo 1, 2 and 1.
            sbPerm1.Append("ORDER BY EmployeeFPSNIRecords.Counter DESC, EmployeeFPSNIRecords.NILetterNo DESC")

            PermCommand0.Connection = OpenIPPConnection()
            PermCommand0.CommandText = sbPerm1.ToString()
            PermReader = PermCommand0.ExecuteReader()

            While PermReader.Read
                strPermNILetter.EmployeeNo = PermReader.GetInt32(0)
                strPermNILetter.PeriodNo = PermReader.GetInt32(1)
                ' NILetterNo is read as a 16-bit value and widened into the Integer field of the
                ' structure.
                strPermNILetter.NILetterNo = PermReader.GetInt16(2)
                strPermNILetter.Counter = PermReader.GetInt32(3)

                ' EmployeePeriodSplits is a structure, so Add stores a boxed copy. Overwriting the
                ' same variable on the next row leaves entries already in the list unchanged.
                ArrPermNILetters.Add(strPermNILetter)
            End While

            ' Every record is in memory before the reader closes. The close and reopen then free
            ' the shared connection for the updates.
            PermReader.Close()
            PermCommand0.Connection.Close()
            PermCommand0.Connection.Open()

            ' The number resets only when the employee differs from the previous row. An employee
            ' whose records are not adjacent in Counter order therefore starts again at 1 in each
            ' separate run.
            For Each strPermNILetter In ArrPermNILetters
                If Not PreviousEmployeeNo = strPermNILetter.EmployeeNo Then
                    NILetterNumber = 1
                End If

                'Update permenent record table
                sbPerm0.Append("UPDATE EmployeeFPSNIRecords SET NILetterNo = " & NILetterNumber & " ")
                sbPerm0.Append("WHERE Counter = " & strPermNILetter.Counter.ToString & " ")
                PermCommand0.CommandText = sbPerm0.ToString

                PermCommand0.ExecuteNonQuery()
                sbPerm0.Length = 0

                PreviousEmployeeNo = strPermNILetter.EmployeeNo

                NILetterNumber += 1
            Next

            PermCommand0.Connection.Close()
        Catch ex As Exception
            Throw New ExceptionHandler.ConversionException(ex.ToString, ex, PermCommand0.Connection.ConnectionString, PermCommand0.Connection.State.ToString, PermCommand0.CommandText, ErrLocation)
        Finally
            ArrPermNILetters.Clear()
            ArrPermNILetters = Nothing
            PermCommand0 = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Finds the IPP EmployeeNo for a PM employee code by matching Employees.EmployeeCode against
    ''' the trimmed code. It returns 0 whenever the lookup fails, including when no row matches,
    ''' because reading Rows(0) of an empty table throws inside the Try. The code must convert with
    ''' CLng, since that conversion runs before the Try and would throw to the caller. Each call
    ''' reopens the shared IPP connection.
    ''' </summary>
    Private Function GetEmployeeNo(ByVal EmployeeCode As String) As Long
        Dim command As New OleDb.OleDbCommand
        Dim EmployeeNo As Long = CLng(EmployeeCode)
        Dim adapter As New OleDb.OleDbDataAdapter

        Try
            Dim _dt As DataTable = New DataTable

            command.Connection = OpenIPPConnection()
            command.CommandText = "SELECT TOP 1 [EmployeeNo],[EmployeeCode] FROM Employees WHERE [EmployeeCode] = ? "
            command.Parameters.AddWithValue("EmployeeCode", EmployeeCode.Trim)
            adapter.SelectCommand = command
            adapter.Fill(_dt)

            ' Only the first matching row is read, and TOP 1 limits the result if several IPP
            ' employees share a code.
            EmployeeNo = CLng(_dt.Rows(0).Item("EmployeeNo"))
            _dt = Nothing

        Catch ex As Exception
            EmployeeNo = 0
        End Try

        Return EmployeeNo

    End Function

#End Region

    ''' <summary>
    ''' Get PAYE-Master info ( COM )
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetPMCompany() As Boolean
        ' Reads the PM COM table into dtPMCompany, with the contact country name joined from
        ' WPRCountries. A ConversionException from opening the connection is logged and gives
        ' False. An OleDbException or other error from the query is wrapped and thrown. The
        ' command and adapter are then disposed in separate guarded blocks, so a disposal failure
        ' is only logged.
        Dim result As Boolean = False

        Dim command As New OleDb.OleDbCommand
        Dim adapter As New OleDb.OleDbDataAdapter
        Dim SQLstring As New StringBuilder

        'Get data from Company table in PAYE-Master
        SQLstring.Append("SELECT [CoAddr1], [CoAddr2], [CoAddr3], [CoAddr4], [CoDistName], ")
        SQLstring.Append("[CoECON], [CoEmpCode], [CoName], [CoPCode], [CoPermitNo], ")
        SQLstring.Append("[CoTaxDistrict], [CoTaxRef], [FBIContactName], [FBIContactEmail], [FBIContactPhone], ")
        SQLstring.Append("[FBIContactRole], [FBIPassword], [FBISenderID], [FBIInYearEnabled], [CMSEmployerReference] ")
        SQLstring.Append(", [RTISubmissions], [CeasedTradingDate], [CoAccountsOfficeNo], [CoUTRTaxRef], [CoUTRSelfAssesment] ")
        SQLstring.Append(", [AnnualPaySchemeIndicator], [WPRLinkedToOpenEnrol] ")
        SQLstring.Append(", [WPRContactName] ")
        SQLstring.Append(", [WPRContactAddress1], [WPRContactAddress2], [WPRContactAddress3], [WPRContactAddress4], [WPRContactPostcode] ")
        SQLstring.Append(", WPRCountries.[Country] As Country ")
        SQLstring.Append(", [WPRContactTel] ")
        SQLstring.Append(", [WPRContactEmail] ")
        SQLstring.Append(", [WPRContactSignatory] ")
        SQLstring.Append(", [WPRContactUseCompanyDetails] ")
        ' LEFT JOIN keeps the company row even when its contact country id has no WPRCountries
        ' match. Country is then DBNull, which becomes an empty string when the insert calls
        ' ToString on it.
        SQLstring.Append("FROM COM LEFT JOIN WPRCountries ON COM.WPRContactCountry = WPRCountries.ID ")

        Try
            command.Connection = OpenPMConnection()
            command.CommandText = SQLstring.ToString()
            adapter.SelectCommand = command
            ' Every COM row loaded here becomes one insert in the parameterless AddIPPCompany.
            adapter.Fill(dtPMCompany)

            result = True
        Catch ex As ConversionException
            'Not available
            ExceptionLogger.LogException(ex)
        Catch sqlEx As OleDbException
            Throw New ExceptionHandler.ConversionException(sqlEx.ToString, sqlEx, command.Connection.ConnectionString, command.Connection.State.ToString, command.CommandText, "Brarozo.App.Conversion.Business.SimpleTypes: GetPMCompany()")
        Catch ex As Exception
            Throw New ExceptionHandler.ConversionException(ex.ToString, ex, command.Connection.ConnectionString, command.Connection.State.ToString, command.CommandText, "Brarozo.App.Conversion.Business.SimpleTypes: GetPMCompany()")
        End Try

        Try
            command.Dispose()
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
        Finally
            command = Nothing
        End Try

        Try
            adapter.Dispose()
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
        Finally
            adapter = Nothing
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Get PMS Employee info ( EMP )
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetPMEmployees() As Boolean
        ' Reads EMP joined to EMP3 into dtPMEmployees, then replaces nulls in its typed columns
        ' through DefaultData. The employee insert can then use ToString, Val and Left on those
        ' columns without meeting DBNull.
        Dim result As Boolean = False

        Dim command As New OleDb.OleDbCommand
        Dim adapter As New OleDb.OleDbDataAdapter
        Dim SQLstring As New StringBuilder

        'Get data from Employee table in PAYE-Master
        SQLstring.Append("SELECT 0, EMP.[Addr1], EMP.[Addr2], EMP.[Addr3], EMP.[Addr4], ")
        SQLstring.Append("EMP.[Director], EMP.[EmpNo], EMP.[FirstName], EMP.[HolsAll], EMP.[HolsTD], ")
        SQLstring.Append("EMP.[KnownAs], EMP.[NiNo], EMP.[PayFreq], EMP.[Pcode], EMP.[PrvTaxCode], ")
        SQLstring.Append("EMP.[RoundBF], EMP.[RoundCF], EMP.[SMPTD], EMP.[SSPTD], EMP.[Surname], EMP.[MiddleName], ")
        SQLstring.Append("EMP.[TaxP45], EMP.[TaxPayP45], EMP.[Tel], EMP.[Title], ")
        SQLstring.Append("EMP.[Week1Basis], EMP.[Wk53Ind], EMP3.[SAPTD], EMP3.[SPPTD], EMP3.[ASPPTD], EMP.[NetPayTP] ")
        SQLstring.Append(", EMP3.[PassportNo], EMP3.[HoursWorkedPerWeek], EMP3.[IrregularPaymentIndicator], EMP3.[P46PenOccPenInd] ")
        SQLstring.Append(", EMP3.[PartnerSurname], EMP3.[PartnerForename], EMP3.[PartnerNINumber], EMP3.[AnnualPayIndicator] ")
        SQLstring.Append(", EMP3.[RTILeaveDateSent], EMP3.[RTIPaymentAfterLeaving] ")
        SQLstring.Append(", EMP3.[WPRTransitionalPeriod] ")
        SQLstring.Append(", EMP.[EmailAddress], EMP3.[ApprenticeshipEndDate] ")
        SQLstring.Append(", EMP3.[RTIFlexiblyAccessingPensionIsTaxable], EMP3.[RTIPensionDeathBenefitIsTaxable] ")
        SQLstring.Append(", EMP3.[RTIFlexiblyAccessingPensionAmount], EMP3.[RTIPensionDeathBenefitAmount] ")
        SQLstring.Append(", EMP3.[SeriousIllHealthLumpSumTaxable], EMP3.[SeriousIllHealthLumpSum] ")
        SQLstring.Append("FROM EMP ")
        SQLstring.Append("INNER JOIN EMP3 ")
        ' This is an inner join, so employees with no EMP3 row are left out. That is why
        ' CheckEMP3Table runs first in Process.
        SQLstring.Append("ON EMP.EmpNo = EMP3.Empno")

        Try
            command.Connection = OpenPMConnection()
            command.CommandText = SQLstring.ToString()
            adapter.SelectCommand = command
            adapter.Fill(dtPMEmployees)
            ' DefaultData edits dtPMEmployees in place, so its return value is not needed here.
            DefaultData(dtPMEmployees)

            result = True
        Catch ex As ConversionException
            'Not available
            ExceptionLogger.LogException(ex)
        Catch sqlEx As OleDbException
            Throw New ExceptionHandler.ConversionException(sqlEx.ToString, sqlEx, command.Connection.ConnectionString, command.Connection.State.ToString, command.CommandText, "Brarozo.App.Conversion.Business.SimpleTypes: GetPMEmployees()")
        Catch ex As Exception
            Throw New ExceptionHandler.ConversionException(ex.ToString, ex, command.Connection.ConnectionString, command.Connection.State.ToString, command.CommandText, "Brarozo.App.Conversion.Business.SimpleTypes: GetPMEmployees()")
        End Try

        Try
            command.Dispose()
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
        Finally
            command = Nothing
        End Try

        Try
            adapter.Dispose()
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
        Finally
            adapter = Nothing
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Builds a ConvertedAdjustments set from the loaded PM employees. For each employee, the
    ''' flexible pension access, pension death benefit and serious ill-health lump sum amounts are
    ''' checked. Each that is non-zero, positive or negative, adds one company adjustment of that
    ''' classification with its taxable flag and the employee number. It needs dtPMEmployees, so it
    ''' must run after Process and before CleanUp. Otherwise the null table's exception is logged
    ''' and an empty set is returned. A failure part-way returns what was added so far.
    ''' </summary>
    Public Function GetOtherAdjustments() As ConvertedAdjustments
        Dim rtn As New ConvertedAdjustments
        Try
            For Each dr As DataRow In dtPMEmployees.Rows
                Dim employeeID As Integer = DataUtilities.GetSafeInt(dr("EmpNo"))
                Dim taxable As Boolean
                Dim amount As Decimal

                amount = DataUtilities.GetSafeDecimal(dr("RTIFlexiblyAccessingPensionAmount"))
                If CDbl(amount) <> 0 Then
                    taxable = DataUtilities.GetSafeBoolean(dr("RTIFlexiblyAccessingPensionIsTaxable"))
                    rtn.AddCompanyAdjustment(IPPEnums.eAdjPayDedSubClassification.epdtFlexAccessingPensionRights, taxable, employeeID)
                End If

                amount = DataUtilities.GetSafeDecimal(dr("RTIPensionDeathBenefitAmount"))
                If CDbl(amount) <> 0 Then
                    taxable = DataUtilities.GetSafeBoolean(dr("RTIPensionDeathBenefitIsTaxable"))
                    rtn.AddCompanyAdjustment(IPPEnums.eAdjPayDedSubClassification.epdtPensionDeathBenefit, taxable, employeeID)
                End If

                amount = DataUtilities.GetSafeDecimal(dr("SeriousIllHealthLumpSum"))
                If CDbl(amount) <> 0 Then
                    taxable = DataUtilities.GetSafeBoolean(dr("SeriousIllHealthLumpSumTaxable"))
                    rtn.AddCompanyAdjustment(IPPEnums.eAdjPayDedSubClassification.epdtSeriousIllHealthLumpSum, taxable, employeeID)
                End If
            Next
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
        End Try
        Return rtn
    End Function

    ''' <summary>
    ''' Add PMS Company to IPP
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function AddIPPCompany() As Boolean
        ' Inserts each row of dtPMCompany into the IPP Company table with positional parameters.
        ' Text is cut with Left to the target lengths, and the contact name is split into forename
        ' and surname. The ceased trading date goes through PMstrToDateSQL. The pension contact
        ' address comes from either the company or the contact fields. The result is True once any
        ' row is inserted. A connection failure is logged and skips the row, while an insert
        ' failure is wrapped and thrown.
        Dim result As Boolean = False

        Dim CommandNew As New OleDb.OleDbCommand
        Dim SQLstring As New StringBuilder

        Dim index As Integer = 0
        Dim strName As String = ""
        Dim strFirstName As String = ""
        Dim strSurname As String = ""

        ' With no company rows the loop never runs and the stage reports False.
        For index = 0 To dtPMCompany.Rows.Count - 1

            'Reset
            SQLstring.Length = 0

            'Open table
            SQLstring.Append("INSERT INTO Company ")
            SQLstring.Append("( [CompanyNo], [FileLocation], [Address1], [Address2], [Address3], [Address4], [TaxDistrictName], [DSSECONCode], ")
            SQLstring.Append("[DSSEmployerCode], [Name], [Address5], [DSSPermit], [TaxDistrictNo], [TaxEmployerRef], ")
            SQLstring.Append("[IROSForename], [IROSSurname], [IROSEmail], [IROSTelephone], [IROSRole], [IROSPassword], [IROSID], [IROSIYM], [CMSRef] ")
            SQLstring.Append(", [CeasedTrading], [TaxAccountNumber], [RTIEnabled], [CoTaxRef], [SAUTR], [RTIAllEmpsInTaxRef] ")
            SQLstring.Append(", [AnnualScheme], [OpenEnrol] ")
            SQLstring.Append(", [PCName] ")
            SQLstring.Append(", [PCAddress1], [PCAddress2], [PCAddress3], [PCAddress4] ")
            SQLstring.Append(", [PCPostcode] ")
            SQLstring.Append(", [PCCountry] ")
            SQLstring.Append(", [PCTelephone] ")
            SQLstring.Append(", [PCEmail] ")
            SQLstring.Append(", [PCSignatory] ")
            SQLstring.Append(", [PCUseCompanyDetails] ")
            SQLstring.Append(" ) ")
            ' Jet's OLE DB provider binds "?" markers by position, not by name. The 42
            ' AddWithValue calls below must therefore stay in the same order as the 42 columns
            ' listed above.
            SQLstring.Append("VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?")
            SQLstring.Append(", ?, ?, ?, ?, ?, ?")
            SQLstring.Append(", ?, ?")
            SQLstring.Append(", ?")
            SQLstring.Append(", ?, ?, ?, ?")
            SQLstring.Append(", ?")
            SQLstring.Append(", ?")
            SQLstring.Append(", ?")
            SQLstring.Append(", ?")
            SQLstring.Append(", ?")
            SQLstring.Append(", ?")
            SQLstring.Append(" ) ")

            ' The same command serves every row, so its parameters are cleared before this row's
            ' are added.
            CommandNew.Parameters.Clear()

            With dtPMCompany.Rows(index)
                'Set up
                strFirstName = ""
                strSurname = ""

                strName = .Item("FBIContactName").ToString.Trim

                ' Worked example: "Payroll Contact Team" gives forename "Payroll" and surname
                ' "Contact Team". A single word shorter than 36 characters becomes the forename
                ' whole; a longer one is cut to its first 34 characters. An empty name leaves both
                ' parts empty.
                If strName.Length <> 0 Then
                    If strName.IndexOf(" ") > 0 Then
                        strFirstName = strName.Substring(0, strName.IndexOf(" "))
                        strSurname = strName.Substring(strName.IndexOf(" "), strName.Length - strName.IndexOf(" ")).Trim
                    ElseIf strName.Length < 36 Then
                        strFirstName = strName
                    Else
                        strFirstName = strName.Substring(0, 34)
                    End If
                End If

                ' CInt needs m_Company to be numeric text. A non-numeric company throws here,
                ' outside the Try, and the exception leaves both this method and Process.
                CommandNew.Parameters.AddWithValue("CompanyNo", CInt(m_Company))
                CommandNew.Parameters.AddWithValue("FileLocation", Left(m_IPPDBLocation, 255))
                CommandNew.Parameters.AddWithValue("Address1", Left(.Item("CoAddr1").ToString, 30))
                CommandNew.Parameters.AddWithValue("Address2", Left(.Item("CoAddr2").ToString, 30))
                CommandNew.Parameters.AddWithValue("Address3", Left(.Item("CoAddr3").ToString, 30))
                CommandNew.Parameters.AddWithValue("Address4", Left(.Item("CoAddr4").ToString, 30))
                CommandNew.Parameters.AddWithValue("TaxDistrictName", Left(.Item("CoDistName").ToString, 50))
                CommandNew.Parameters.AddWithValue("DSSECONCode", Left(.Item("CoECON").ToString, 15))
                CommandNew.Parameters.AddWithValue("DSSEmployerCode", Left(.Item("CoEmpCode").ToString, 15))
                CommandNew.Parameters.AddWithValue("Name", Left(.Item("CoName").ToString, 50))
                CommandNew.Parameters.AddWithValue("Address5", Left(.Item("CoPCode").ToString, 30))
                CommandNew.Parameters.AddWithValue("DSSPermit", Left(.Item("CoPermitNo").ToString, 20))
                CommandNew.Parameters.AddWithValue("TaxDistrictNo", Left(.Item("CoTaxDistrict").ToString, 10))
                CommandNew.Parameters.AddWithValue("TaxEmployerRef", Left(.Item("CoTaxRef").ToString, 15))
                CommandNew.Parameters.AddWithValue("IROSForename", strFirstName)
                CommandNew.Parameters.AddWithValue("IROSSurname", strSurname)
                CommandNew.Parameters.AddWithValue("IROSEmail", Left(.Item("FBIContactEmail").ToString.Trim, 129))
                CommandNew.Parameters.AddWithValue("IROSTelephone", Left(.Item("FBIContactPhone").ToString.Trim, 20))
                CommandNew.Parameters.AddWithValue("IROSRole", Left(.Item("FBIContactRole").ToString, 20))
                CommandNew.Parameters.AddWithValue("IROSPassword", Left(.Item("FBIPassword").ToString, 35))
                CommandNew.Parameters.AddWithValue("IROSID", Left(.Item("FBISenderID").ToString, 35))
                ' The Yes/No fields are converted with CBool, so they are passed as Booleans
                ' rather than as raw values.
                CommandNew.Parameters.AddWithValue("IROSIYM", CBool(.Item("FBIInYearEnabled")))
                CommandNew.Parameters.AddWithValue("CMSRef", Left(.Item("CMSEmployerReference").ToString, 12))

                ' PMstrToDateSQL returns the literal "NULL" for anything that is not eight
                ' characters after trimming, and that case is written as DBNull. Otherwise Mid
                ' strips the surrounding double quotes before the text becomes the parameter.
                Dim ceasedTrading As String = PMstrToDateSQL(.Item("CeasedTradingDate").ToString)
                If ceasedTrading = "NULL" Then
                    CommandNew.Parameters.AddWithValue("CeasedTrading", DBNull.Value)
                Else
                    CommandNew.Parameters.AddWithValue("CeasedTrading", Mid(ceasedTrading, 2, ceasedTrading.Length - 2))
                End If
                CommandNew.Parameters.AddWithValue("TaxAccountNumber", Left(.Item("CoAccountsOfficeNo").ToString, 20))
                CommandNew.Parameters.AddWithValue("RTIEnabled", CBool(.Item("RTISubmissions")))
                CommandNew.Parameters.AddWithValue("CoTaxRef", Left(.Item("CoUTRTaxRef").ToString, 10))
                CommandNew.Parameters.AddWithValue("SAUTR", Left(.Item("CoUTRSelfAssesment").ToString, 10))

                'Default to monthly submissions only
                CommandNew.Parameters.AddWithValue("RTIAllEmpsInTaxRef", 2)

                CommandNew.Parameters.AddWithValue("AnnualScheme", CBool(.Item("AnnualPaySchemeIndicator")))
                CommandNew.Parameters.AddWithValue("OpenEnrol", CBool(.Item("WPRLinkedToOpenEnrol")))

                CommandNew.Parameters.AddWithValue("PCName", Left(.Item("WPRContactName").ToString, 80))
                ' When this flag is set, the pension contact address and postcode are copied from
                ' the company's own address fields, cut to 35 and 8 characters, instead of from
                ' the separate contact fields.
                If CBool(.Item("WPRContactUseCompanyDetails")) Then
                    CommandNew.Parameters.AddWithValue("PCAddress1", Left(.Item("CoAddr1").ToString, 35))
                    CommandNew.Parameters.AddWithValue("PCAddress2", Left(.Item("CoAddr2").ToString, 35))
                    CommandNew.Parameters.AddWithValue("PCAddress3", Left(.Item("CoAddr3").ToString, 35))
                    CommandNew.Parameters.AddWithValue("PCAddress4", Left(.Item("CoAddr4").ToString, 35))
                    CommandNew.Parameters.AddWithValue("PCPostcode", Left(.Item("CoPCode").ToString, 8))
                Else
                    CommandNew.Parameters.AddWithValue("PCAddress1", Left(.Item("WPRContactAddress1").ToString, 35))
                    CommandNew.Parameters.AddWithValue("PCAddress2", Left(.Item("WPRContactAddress2").ToString, 35))
                    CommandNew.Parameters.AddWithValue("PCAddress3", Left(.Item("WPRContactAddress3").ToString, 35))
                    CommandNew.Parameters.AddWithValue("PCAddress4", Left(.Item("WPRContactAddress4").ToString, 35))
                    CommandNew.Parameters.AddWithValue("PCPostcode", Left(.Item("WPRContactPostcode").ToString, 8))
                End If

                CommandNew.Parameters.AddWithValue("PCCountry", Left(.Item("Country").ToString, 50))
                CommandNew.Parameters.AddWithValue("PCTelephone", Left(.Item("WPRContactTel").ToString, 35))
                CommandNew.Parameters.AddWithValue("PCEmail", Left(.Item("WPRContactEmail").ToString, 254))
                CommandNew.Parameters.AddWithValue("PCSignatory", Left(.Item("WPRContactSignatory").ToString, 80))
                CommandNew.Parameters.AddWithValue("PCUseCompanyDetails", CBool(.Item("WPRContactUseCompanyDetails")))
            End With

            ' The ConversionException catch only sees failures from OpenIPPConnection. Those are
            ' logged and the loop moves on to the next row. Errors from the insert itself arrive
            ' as OleDbException and are rethrown with the command text and connection details.
            Try
                'Create IPP records
                CommandNew.Connection = OpenIPPConnection()
                CommandNew.CommandText = SQLstring.ToString()
                CommandNew.ExecuteNonQuery()
                ' result is never set back to False, so one successful row is enough for the stage
                ' to pass. Success is judged by the absence of an exception, not by the row count.
                result = True
            Catch ex As ConversionException
                'Not available
                ExceptionLogger.LogException(ex)
            Catch sqlEx As OleDbException
                Throw New ExceptionHandler.ConversionException(sqlEx.ToString, sqlEx, CommandNew.Connection.ConnectionString, CommandNew.Connection.State.ToString, CommandNew.CommandText, "Brarozo.App.Conversion.Business.SimpleTypes: AddIPPCompany()")
            Catch ex As Exception
                Throw New ExceptionHandler.ConversionException(ex.ToString, ex, CommandNew.Connection.ConnectionString, CommandNew.Connection.State.ToString, CommandNew.CommandText, "Brarozo.App.Conversion.Business.SimpleTypes: AddIPPCompany()")
            End Try
        Next

        Try
            CommandNew.Dispose()
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
        Finally
            CommandNew = Nothing
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Replaces DBNull in place across every row: Decimal becomes 0, Int16 and Int32 become 0,
    ''' String becomes empty, and Date becomes the default DateTime (1 January of year 1). Columns
    ''' of other types, such as Boolean or Double, stay DBNull. It returns the same table it was
    ''' given. After logging a failed assignment it returns Nothing, and rows changed before the
    ''' failure stay changed.
    ''' </summary>
    Private Function DefaultData(ByVal origDataSet As DataTable) As DataTable
        Try
            Dim dcCol As DataColumn
            Dim colcount As Integer
            For Each drRow As DataRow In origDataSet.Rows
                For colcount = 0 To origDataSet.Columns.Count - 1
                    If IsDBNull(drRow(colcount)) Then
                        dcCol = origDataSet.Columns(colcount)
                        If dcCol.DataType Is GetType(Decimal) Then
                            drRow(colcount) = CDec(0)
                        ElseIf dcCol.DataType Is GetType(Int16) Then
                            drRow(colcount) = 0
                        ElseIf dcCol.DataType Is GetType(Int32) Then
                            drRow(colcount) = 0
                        ElseIf dcCol.DataType Is GetType(String) Then
                            drRow(colcount) = ""
                        ElseIf dcCol.DataType Is GetType(Date) Then
                            drRow(colcount) = CDate(Nothing)
                        End If
                    End If
                Next
            Next

            DefaultData = origDataSet
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
            DefaultData = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Turns Nothing, or anything whose text is empty, into DBNull. DBNull.ToString is an empty
    ''' string, so DBNull passes through unchanged, and an empty string left by DefaultData becomes
    ''' DBNull again. Zero is kept, since "0" is not empty.
    ''' </summary>
    Private Function ValueOrNull(ByVal value As Object) As Object
        If value Is Nothing OrElse value.ToString.Length = 0 Then Return DBNull.Value
        Return value
    End Function

    ''' <summary>
    ''' Doubles every single quote and every double quote so the text can sit inside a quoted SQL
    ''' literal; for example, it's becomes it''s.
    ''' </summary>
    Private Function SafeSQL(ByVal OriginalSQL As String) As String
        Dim TempSQL As String

        'Replace single quotes with double single quotes to 'escape' them
        TempSQL = Replace(OriginalSQL, "'", "''")

        ' Replace double quotes with two double quotes to 'escape' them
        TempSQL = Replace(TempSQL, """", """""")

        SafeSQL = TempSQL
    End Function

    ''' <summary>
    ''' Turn PM date string into Access-friendly SQL Date string
    ''' </summary>
    ''' <param name="PMdateStr">String in format [YYYYMMDD]</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function PMstrToDateSQL(ByVal PMdateStr As String) As String

        ' After trimming, any length other than eight, including empty, gives the marker "NULL",
        ' which the caller checks for.
        PMdateStr = Trim(PMdateStr)
        If Len(PMdateStr) <> 8 Then Return "NULL"

        ' Otherwise the result joins, with slashes, the last two characters, the two characters
        ' starting at position five (the month), and the first four. It is wrapped in double quotes so it can
        ' go straight into SQL text or have the quotes stripped by the caller.
        Return ("""" & Right(PMdateStr, 2) & "/" & Mid(PMdateStr, 5, 2) & "/" & Left(PMdateStr, 4) & """")
    End Function

    ''' <summary>
    ''' Add PMS Employees to IPP
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function AddIPPEmployees() As Boolean
        ' Inserts each row of dtPMEmployees into the IPP Employees table with positional
        ' parameters. Text fields are cut to the IPP lengths, numeric fields pass through
        ' ValueOrNull, and Yes/No fields go through CBool. The new-RTI-employee and starter-sent
        ' flags are fixed at False and True for everyone. Results and errors are handled as in the
        ' company insert: True after any successful row, a failed open logged and skipped, a
        ' failed insert wrapped and thrown.
        Dim result As Boolean = False

        Dim CommandNew As New OleDb.OleDbCommand
        Dim SQLstring As New StringBuilder
        'Add to the employees table
        Dim index As Integer = 0

        For index = 0 To dtPMEmployees.Rows.Count - 1
            'Reset
            SQLstring.Length = 0

            'Open table
            SQLstring.Append("INSERT INTO Employees")

            'Insert fields
            SQLstring.Append(" ( [activestatus], [Address1], [Address2], [Address3], [Address4], [CurrentDirector], ")
            SQLstring.Append("[EmployeeCode], [Forename1], [HolidayAllowance], [HolidayLeft], [AKA], [NINo], ")
            SQLstring.Append("[CurrentPayFrequency], [Address5], [P45PrevTaxCode], [InitialRoundingBF], ")
            SQLstring.Append("[InitialRoundingCF], [InitialSMPYTD], [InitialSSPYTD], [Surname], [Forename2], ")
            SQLstring.Append("[PreviousEmploymentTaxPaid], [PreviousEmploymentGross], ")
            SQLstring.Append("[PhoneNo], [Title], [Week1], [Week53Run], [InitialSAPYTD], ")
            SQLstring.Append("[InitialSPPYTD], [InitialNetPayYTD], [InitialActualPayYTD], [InitialASPPYTD]")
            SQLstring.Append(", [PassportNo], [WeeklyContractedHours], [IrregularPayments], [RTINewEmployee], [FPSNewStarterSent], [OccupationalPension] ")
            SQLstring.Append(", [ASPPPartnerSurname], [ASPPPartnerForename], [ASPPPartnerNINumber] ")
            SQLstring.Append(", [RTILeaveDateSent], [RTIPaymentAfterLeaving], [PayAnnually] ")
            SQLstring.Append(", [PAETransitionalPeriod] ")
            SQLstring.Append(") ")

            'Do values...
            SQLstring.Append("VALUES (?, ?, ?, ?, ?, ?, ")
            SQLstring.Append("?, ?, ?, ?, ?, ?, ")
            SQLstring.Append("?, ?, ?, ?, ")
            SQLstring.Append("?, ?, ?, ?, ?, ")
            SQLstring.Append("?, ?, ")
            SQLstring.Append("?, ?, ?, ?, ?, ")
            SQLstring.Append("?, ?, ?, ?")
            SQLstring.Append(", ?, ?, ?, ?, ?, ?")
            SQLstring.Append(", ?, ?, ?")
            SQLstring.Append(", ?, ?, ?")
            SQLstring.Append(", ?")
            SQLstring.Append(")")

            ' The command is reused for every employee, so its parameters are cleared before each
            ' row's set is added.
            CommandNew.Parameters.Clear()

            With dtPMEmployees.Rows(index)

                'Values required
                'activestatus
                CommandNew.Parameters.AddWithValue("activestatus", 0)
                CommandNew.Parameters.AddWithValue("Address1", Left(.Item("Addr1").ToString, 25))
                CommandNew.Parameters.AddWithValue("Address2", Left(.Item("Addr2").ToString, 25))
                CommandNew.Parameters.AddWithValue("Address3", Left(.Item("Addr3").ToString, 25))
                CommandNew.Parameters.AddWithValue("Address4", Left(.Item("Addr4").ToString, 25))
                CommandNew.Parameters.AddWithValue("CurrentDirector", ValueOrNull(.Item("Director")))
                ' The PM EmpNo becomes the IPP EmployeeCode, cut to 10 characters. GetEmployeeNo
                ' later matches on this code to attach NI records to the IPP employee.
                CommandNew.Parameters.AddWithValue("EmployeeCode", Left(.Item("EmpNo").ToString, 10))
                CommandNew.Parameters.AddWithValue("Forename1", Left(.Item("FirstName").ToString, 15))
                CommandNew.Parameters.AddWithValue("HolidayAllowance", ValueOrNull(.Item("HolsAll")))
                ' Val reads each value as a number, so 25 allowed and 10.5 taken leaves 14.5.
                ' DefaultData has already turned null Decimal and integer values into 0.
                CommandNew.Parameters.AddWithValue("HolidayLeft", Val(.Item("HolsAll")) - Val(.Item("HolsTD")))
                CommandNew.Parameters.AddWithValue("AKA", Left(.Item("KnownAs").ToString, 20))
                CommandNew.Parameters.AddWithValue("NINo", Left(.Item("NiNo").ToString, 9))
                ' Only the first character of the PM pay frequency is kept.
                CommandNew.Parameters.AddWithValue("CurrentPayFrequency", Left(.Item("PayFreq").ToString, 1))
                CommandNew.Parameters.AddWithValue("Address5", Left(.Item("Pcode").ToString, 25))
                CommandNew.Parameters.AddWithValue("P45PrevTaxCode", Left(.Item("PrvTaxCode").ToString, 10))
                CommandNew.Parameters.AddWithValue("InitialRoundingBF", ValueOrNull(.Item("RoundBF")))
                CommandNew.Parameters.AddWithValue("InitialRoundingCF", ValueOrNull(.Item("RoundCF")))
                CommandNew.Parameters.AddWithValue("InitialSMPYTD", ValueOrNull(.Item("SMPTD")))
                CommandNew.Parameters.AddWithValue("InitialSSPYTD", ValueOrNull(.Item("SSPTD")))
                CommandNew.Parameters.AddWithValue("Surname", Left(.Item("Surname").ToString, 20))
                CommandNew.Parameters.AddWithValue("Forename2", Left(.Item("MiddleName").ToString, 15))
                CommandNew.Parameters.AddWithValue("PreviousEmploymentTaxPaid", ValueOrNull(.Item("TaxP45")))
                CommandNew.Parameters.AddWithValue("PreviousEmploymentGross", ValueOrNull(.Item("TaxPayP45")))
                CommandNew.Parameters.AddWithValue("PhoneNo", Left(.Item("Tel").ToString, 25))
                CommandNew.Parameters.AddWithValue("Title", Left(.Item("Title").ToString, 4))
                CommandNew.Parameters.AddWithValue("Week1", ValueOrNull(.Item("Week1Basis")))
                CommandNew.Parameters.AddWithValue("Week53Run", ValueOrNull(.Item("Wk53Ind")))
                CommandNew.Parameters.AddWithValue("InitialSAPYTD", ValueOrNull(.Item("SAPTD")))
                CommandNew.Parameters.AddWithValue("InitialSPPYTD", ValueOrNull(.Item("SPPTD")))
                ' The initial net pay and the initial actual pay year-to-date both take the PM
                ' NetPayTP value.
                CommandNew.Parameters.AddWithValue("InitialNetPayYTD", ValueOrNull(.Item("NetPayTP")))
                CommandNew.Parameters.AddWithValue("InitialActualPayYTD", ValueOrNull(.Item("NetPayTP")))
                CommandNew.Parameters.AddWithValue("InitialASPPYTD", ValueOrNull(.Item("ASPPTD")))
                ' The passport and partner fields use ToString, so an empty value is written as an
                ' empty string rather than as null.
                CommandNew.Parameters.AddWithValue("PassportNo", .Item("PassportNo").ToString)
                CommandNew.Parameters.AddWithValue("WeeklyContractedHours", ValueOrNull(.Item("HoursWorkedPerWeek")))
                CommandNew.Parameters.AddWithValue("IrregularPayments", CBool(.Item("IrregularPaymentIndicator")))
                CommandNew.Parameters.AddWithValue("RTINewEmployee", False)
                CommandNew.Parameters.AddWithValue("FPSNewStarterSent", True)
                CommandNew.Parameters.AddWithValue("OccupationalPension", CBool(.Item("P46PenOccPenInd")))
                CommandNew.Parameters.AddWithValue("ASPPPartnerSurname", .Item("PartnerSurname").ToString)
                CommandNew.Parameters.AddWithValue("ASPPPartnerForename", .Item("PartnerForename").ToString)
                CommandNew.Parameters.AddWithValue("ASPPPartnerNINumber", .Item("PartnerNINumber").ToString)
                CommandNew.Parameters.AddWithValue("RTILeaveDateSent", CBool(.Item("RTILeaveDateSent")))
                CommandNew.Parameters.AddWithValue("RTIPaymentAfterLeaving", CBool(.Item("RTIPaymentAfterLeaving")))
                CommandNew.Parameters.AddWithValue("PayAnnually", CBool(.Item("AnnualPayIndicator")))
                CommandNew.Parameters.AddWithValue("PAETransitionalPeriod", CBool(.Item("WPRTransitionalPeriod")))
            End With

            Try
                'Create IPP records
                CommandNew.Connection = OpenIPPConnection()

                CommandNew.CommandText = SQLstring.ToString()
                CommandNew.ExecuteNonQuery()
                result = True
            Catch ex As ConversionException
                'Not available
                ExceptionLogger.LogException(ex)
            Catch sqlEx As OleDbException
                Throw New ExceptionHandler.ConversionException(sqlEx.ToString, sqlEx, CommandNew.Connection.ConnectionString, CommandNew.Connection.State.ToString, CommandNew.CommandText, "Brarozo.App.Conversion.Business.SimpleTypes: AddIPPEmployees()")
            Catch ex As Exception
                Throw New ExceptionHandler.ConversionException(ex.ToString, ex, CommandNew.Connection.ConnectionString, CommandNew.Connection.State.ToString, CommandNew.CommandText, "Brarozo.App.Conversion.Business.SimpleTypes: AddIPPEmployees()")
            End Try

        Next

        Try
            CommandNew.Dispose()
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
        Finally
            CommandNew = Nothing
        End Try
        Return result
    End Function

#End Region

#Region "IPP"

#Region "Add new IPP company"

    ''' <summary>
    ''' Registers the new company with the DAL under the ADDNEWIPPCOMPANY requirement by sending a
    ''' one-row table of id, full name and data file location. The name keeps only the text after
    ''' the first hyphen and the character that follows it, so "12 - Example" becomes "Example".
    ''' Success means the DAL reported at least one affected record. Any exception is logged and
    ''' gives False.
    ''' </summary>
    Private Function AddIPPCompany(ByVal nextCompany As Integer, ByVal companyName As String, ByVal IPPDataLocation As String) As Boolean
        Dim _result As Boolean = False

        companyName = LTrim(companyName.Substring(companyName.IndexOf("-") + 2))
        Dim _inputData() As Object = New Object() {nextCompany, companyName, IPPDataLocation}

        Try
            With m_DALService.InputData
                .DataRequirement = "ADDNEWIPPCOMPANY"

                'Create table structure...

                ' The input table is replaced rather than cleared so its columns match this
                ' request exactly. _inputData must follow the same column order: id, name,
                ' location.
                .DataTable = New DataTable
                .DataTable.Columns.Add("ID", Type.GetType("System.Int32"))
                .DataTable.Columns.Add("FullName", Type.GetType("System.String"))
                .DataTable.Columns.Add("DataFileLocation", Type.GetType("System.String"))
            End With

            'Add row to table
            With m_DALService
                .CurrentRow = .InputData.DataTable.Rows.Add(_inputData)
                .ProcessData()
                ' RecordsAffected comes from the DAL's output for this request; zero counts as
                ' failure.
                _result = (.OutputData.RecordsAffected > 0)
            End With
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
        End Try

        Return _result
    End Function

#End Region

#End Region

#End Region

#Region "Update database with old paye master data not valid to the new structure"
    ''' <summary>
    ''' Adds a bare EMP3 row, holding only EmpNo, for every PM EMP row that lacks one, writing to
    ''' the PM file itself. False means the insert failed and was logged. Process still runs the
    ''' employee read afterwards, and that read leaves out any employee still missing from EMP3.
    ''' </summary>
    Private Function CheckEMP3Table() As Boolean

        Dim result As Boolean = True
        Dim CommandNew As New OleDb.OleDbCommand
        Dim sqlString As String

        sqlString = "Insert Into EMP3 (EmpNo) SELECT EMPNO FROM EMP WHERE EMP.EmpNo Not In (SELECT EmpNo FROM EMP3)"
        Try

            'Add any missing EMP3 records
            CommandNew.Connection = OpenPMConnection()
            CommandNew.CommandText = sqlString
            CommandNew.ExecuteNonQuery()

        Catch ex As Exception
            result = False
            ExceptionLogger.LogException(ex)

        End Try
        Return result


    End Function


    ''' <summary>
    ''' Sends an UPDATEDFIELDS request, then walks the returned rows of TableName, DatabaseType and
    ''' FieldName. For each row it sends an EXISTINGFIELDS request and records the field name when
    ''' the DAL output table has no column of that name. It finishes with a CREATEFIELD request.
    ''' DatabaseType "0" marks PM rows and anything else IPP rows. A failure on one row is logged
    ''' and the walk continues, and the function always returns True.
    ''' </summary>
    Private Function UpdateDatabase(ByVal Company As String) As Boolean
        Dim lastTable As String = ""
        Dim fieldsList As New ArrayList

        With m_DALService
            'PAYE-Master Data
            With .InputData
                .DataRequirement = "UPDATEDFIELDS"
            End With

            'Update table with data from Input table
            .ProcessData()

            With .OutputData
                'Get updated field from output table
                With .DataTable
                    For Each dr As DataRow In .Rows
                        Try
                            'Set last table name
                            If lastTable <> dr.Item("TableName").ToString Then
                                lastTable = dr.Item("TableName").ToString
                            End If

                            'Get PAYE-Master fields
                            If dr.Item("DatabaseType").ToString = "0" Then
                                'PAYE-Master Data
                                With m_DALService.InputData
                                    .DataRequirement = "EXISTINGFIELDS"
                                End With

                                'Update table with field from Input table
                                m_DALService.ProcessData()
                            Else
                                'IPP Data
                                With m_DALService.InputData
                                    .DataRequirement = "EXISTINGFIELDS"
                                End With

                                'Update table with field from Input table
                                m_DALService.ProcessData()
                            End If

                            'Check to see if the field exists on the alternate (old) file
                            If Not m_DALService.OutputData.DataTable.Columns.Contains(dr.Item("FieldName").ToString) Then
                                fieldsList.Add(dr.Item("FieldName").ToString)
                            End If
                        Catch ex As Exception
                            ExceptionLogger.LogException(ex)
                        End Try
                    Next
                End With

            End With

            'Create alternate fields
            With m_DALService.InputData
                .DataRequirement = "CREATEFIELD"
            End With

            'Update table with data from Input table
            m_DALService.ProcessData()
        End With

        Return True

    End Function

#End Region

#Region "RTI Data Conversion"

    Public Property CurrentStatus As ConversionFlowStatuses Implements IFlow.CurrentStatus
        Get
            Return m_CurrentStatus
        End Get
        Set(ByVal value As ConversionFlowStatuses)
            m_CurrentStatus = value
        End Set
    End Property

    ''' <summary>
    ''' Replacing the service redirects every later DAL request. Set it before Initialise, which
    ''' reads CurrentRow from it.
    ''' </summary>
    Public Property DALService As ServiceBusiness Implements IFlow.DALService
        Get
            Return m_DALService
        End Get
        Set(ByVal value As ServiceBusiness)
            m_DALService = value
        End Set
    End Property

    Public Property Company As String
        Get
            Return m_Company
        End Get
        Set(ByVal value As String)
            m_Company = value
        End Set
    End Property

    Public Property PMDBLocation As String
        Get
            Return m_PMDBLocation
        End Get
        Set(ByVal value As String)
            m_PMDBLocation = value
        End Set
    End Property

    Public Property IPPDBLocation As String
        Get
            Return m_IPPDBLocation
        End Get
        Set(ByVal value As String)
            m_IPPDBLocation = value
        End Set
    End Property

    Public Property PMCompanyName As String
        Get
            Return m_PMCompanyName
        End Get
        Set(ByVal value As String)
            m_PMCompanyName = value
        End Set
    End Property

    ''' <summary>
    ''' VB's And evaluates both sides, so all three conversions run even when an earlier one returns
    ''' False. EPS and EYU return True whenever they finish without throwing, so a False here comes
    ''' from the FPS part.
    ''' </summary>
    Private Function ConvertRTIdata() As Boolean
        Dim result As Boolean = False
        If ConvertRTI_EPSdata And ConvertRTI_FPSdata And ConvertRTI_EYUdata Then
            result = True
        End If
        Return result
    End Function

    ''' <summary>
    ''' Copies successful EPS history for the current PM tax year in two passes. First, each
    ''' RTIAuditEPS record with status 1 and destination 1 becomes an RTIAudit header of type "EPS".
    ''' Then each submitted RTIEPS record becomes an IPP RTIEPS row. A failed PM open is logged and
    ''' leaves nothing to copy. Query and insert errors are wrapped and thrown. Otherwise the result
    ''' is True.
    ''' </summary>
    Private Function ConvertRTI_EPSdata() As Boolean
        Dim result As Boolean = False
        'this proc uses the CorrelationID from the RTIAuditEPS table to create it's partner record based on the RTIEPS table and the STAT table
        'A status of 1 = Full-successful response received.
        'No destination type will be of only one value at this stage but it's worth including in the select for the future.

        Dim CommandPM As New OleDb.OleDbCommand
        Dim CommandIPP As New OleDb.OleDbCommand
        Dim PMdata As New DataTable
        Dim PMEpsData As New DataTable
        Dim SQLstring As New StringBuilder
        Dim PMRtiEpsDataAdapter As New OleDb.OleDbDataAdapter
        Dim RtiEpsDataAdapter As New OleDb.OleDbDataAdapter
        Dim taxYear As New Integer

        Dim index As Integer

        'Get the current tax year from STAT. We will use this value to grab only relevant records
        'so that we don't confuse the field, firstly in the main query and secondly when we add data back
        taxYear = GetCurrentPMTaxYear()

        SQLstring.Append("SELECT [SubmissionDate], [DestinationType], [SubmissionStatus], [CorrelationID], [TaxYear], [PayMonth], [FinalForYear] ")
        SQLstring.Append("FROM RTIAuditEPS ")
        SQLstring.Append("WHERE [SubmissionStatus] = 1 ")
        SQLstring.Append("AND [DestinationType] = 1 ")
        ' A taxYear of 0 means STAT could not be read or held no year, and then the year filter is
        ' left off so every year is copied.
        If taxYear > 0 Then
            SQLstring.Append("AND [TaxYear] = " & taxYear.ToString)
        End If

        Try
            CommandPM.Connection = OpenPMConnection()
            CommandPM.CommandText = SQLstring.ToString()
            PMRtiEpsDataAdapter.SelectCommand = CommandPM
            PMRtiEpsDataAdapter.Fill(PMdata)
        Catch cex As ExceptionHandler.ConversionException
            ExceptionLogger.LogException(cex)
        Catch sqlEx As OleDbException
            Throw New ExceptionHandler.ConversionException(sqlEx.ToString, sqlEx, CommandPM.Connection.ConnectionString, CommandPM.Connection.State.ToString, CommandPM.CommandText, "Brarozo.App.Conversion.Business.SimpleTypes: ConvertRTI_EPSdata()")
        Catch ex As Exception
            Throw New ExceptionHandler.ConversionException(ex.ToString, ex, CommandPM.Connection.ConnectionString, CommandPM.Connection.State.ToString, CommandPM.CommandText, "Brarozo.App.Conversion.Business.SimpleTypes: ConvertRTI_EPSdata()")
        End Try

        ' Index 1 is April, the first month of the UK tax year, through index 12 for March. Index
        ' 0 holds an empty name, so a period number can index the array directly.
        Dim PeriodNames(12) As String
        PeriodNames(0) = ""
        PeriodNames(1) = "April"
        PeriodNames(2) = "May"
        PeriodNames(3) = "June"
        PeriodNames(4) = "July"
        PeriodNames(5) = "August"
        PeriodNames(6) = "September"
        PeriodNames(7) = "October"
        PeriodNames(8) = "November"
        PeriodNames(9) = "December"
        PeriodNames(10) = "January"
        PeriodNames(11) = "February"
        PeriodNames(12) = "March"

        'Add audit header values
        CommandIPP.Connection = OpenIPPConnection()
        ' One IPP command serves every header row, so its parameters are cleared on each pass.
        ' Opening the IPP connection sits outside any Try, so a failure there throws straight out.
        For index = 0 To PMdata.Rows.Count - 1
            'Reset
            SQLstring.Length = 0

            'Open table
            SQLstring.Append("INSERT INTO RTIAudit ( ")
            SQLstring.Append("  [CorrelationID], [UserFullName], [SubmissionDate], [SubmissionType], [EntryType], [SubmissionStatus], [PayrollMonth], [Period], [IsFinal] ")
            SQLstring.Append(" ) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ? ) ")

            CommandIPP.Parameters.Clear()

            With PMdata.Rows(index)
                CommandIPP.Parameters.AddWithValue("CorrelationID", Left(.Item("CorrelationID").ToString, 50))
                CommandIPP.Parameters.AddWithValue("UserFullName", "PAYE-Master")
                ' The PM submission date is passed as its text form, not as a DateTime.
                CommandIPP.Parameters.AddWithValue("SubmissionDate", .Item("SubmissionDate").ToString)
                CommandIPP.Parameters.AddWithValue("SubmissionType", "EPS")
                CommandIPP.Parameters.AddWithValue("EntryType", "Live")
                CommandIPP.Parameters.AddWithValue("SubmissionStatus", "Successful")
                ' The last two characters of PayMonth, trimmed, pick the month name: a value
                ' ending "03" gives index 3, "June".
                CommandIPP.Parameters.AddWithValue("PayrollMonth", PeriodNames(CInt(Trim(Right(.Item("PayMonth").ToString, 2)))))
                ' Worked example: TaxYear 2016 with PayMonth ending "03" gives (2016 - 1) * 1000 +
                ' 100 + 3 = 2015103. EPS periods always take the monthly offset of 100.
                CommandIPP.Parameters.AddWithValue("Period", ((CInt(.Item("TaxYear").ToString) - 1) * 1000 + 100 + CInt(Right(.Item("PayMonth").ToString, 2))))
                CommandIPP.Parameters.AddWithValue("IsFinal", CBool(.Item("FinalForYear")))
            End With

            Try
                CommandIPP.CommandText = SQLstring.ToString()
                CommandIPP.ExecuteNonQuery()

            Catch cex As ExceptionHandler.ConversionException
                ExceptionLogger.LogException(cex)
            Catch sqlEx As OleDbException
                Throw New ExceptionHandler.ConversionException(sqlEx.ToString, sqlEx, CommandIPP.Connection.ConnectionString, CommandIPP.Connection.State.ToString, CommandIPP.CommandText, "Brarozo.App.Conversion.Business.SimpleTypes: ConvertRTI_EPSdata()")
            Catch ex As Exception
                Throw New ExceptionHandler.ConversionException(ex.ToString, ex, CommandIPP.Connection.ConnectionString, CommandIPP.Connection.State.ToString, CommandIPP.CommandText, "Brarozo.App.Conversion.Business.SimpleTypes: ConvertRTI_EPSdata()")
            End Try
        Next

        'add eps data from paymaster to ipp
        'first build up the sql string to select from paymaster
        SQLstring = New StringBuilder
        ' Selects every submitted RTIEPS record, with the same optional tax-year filter as the
        ' header query.
        SQLstring.Append("SELECT [TaxYear], [TaxMonth], [EPSMonth], [Submitted], [DateSent], [SMPRecovered], [SMPCompensation], [OSPPRecovered], [OSPPCompensation] ")
        SQLstring.Append(", [ASPPRecovered], [ASPPCompensation], [SAPRecovered], [SAPCompensation], [SSPRecovered], [NICHolidays], [CISDeductions], [AdvanceFromHMRC] ")
        SQLstring.Append(", [FinalForYear], [NoPayment], [CeasedTrading], [NoFuturePayment], [NoFuturePaymentStart], [NoFuturePaymentEnd], [EmploymentAllowance] ")
        SQLstring.Append("FROM RTIEPS ")
        SQLstring.Append("WHERE [Submitted] = True ")
        If taxYear > 0 Then
            SQLstring.Append("AND [TaxYear] = " & taxYear.ToString)
        End If

        Try
            CommandPM.Connection = OpenPMConnection()
            CommandPM.CommandText = SQLstring.ToString()
            RtiEpsDataAdapter.SelectCommand = CommandPM
            RtiEpsDataAdapter.Fill(PMEpsData)
        Catch cex As ExceptionHandler.ConversionException
            ExceptionLogger.LogException(cex)
        Catch sqlEx As OleDbException
            Throw New ExceptionHandler.ConversionException(sqlEx.ToString, sqlEx, CommandPM.Connection.ConnectionString, CommandPM.Connection.State.ToString, CommandPM.CommandText, "Brarozo.App.Conversion.Business.SimpleTypes: ConvertRTI_EPSdata()")
        Catch ex As Exception
            Throw New ExceptionHandler.ConversionException(ex.ToString, ex, CommandPM.Connection.ConnectionString, CommandPM.Connection.State.ToString, CommandPM.CommandText, "Brarozo.App.Conversion.Business.SimpleTypes: ConvertRTI_EPSdata()")
        End Try

        'now add the data into ipp
        For Each EpsRow As DataRow In PMEpsData.Rows
            'Reset
            SQLstring.Length = 0

            'Open table
            SQLstring.Append("INSERT INTO RTIEPS ( ")

            SQLstring.Append("  [TaxYear], [Period], [DateSentToGateway], [Advance], [SSPRecovered], [SMPRecovered], [OSPPRecovered], [SAPRecovered], [ASPPRecovered] ")
            SQLstring.Append(", [SMPCompensation], [OSPPCompensation], [SAPCompensation], [ASPPCompensation], [CISDeductions], [NICHoliday], [NoPay], [IsFinal] ")
            SQLstring.Append(", [NoFuturePay], [NoFuturePayFrom], [NoFuturePayTo], [EmploymentAllowance] ")

            ' The @ names only mark places. The provider binds them by position, so the parameters
            ' below must be added in the order of this VALUES list.
            SQLstring.Append(" ) VALUES (@TaxYear, @Period, @DateSent, @Advance, @SSPRecovered, @SMPRecovered, @OSPPRecovered, @SAPRecovered, @ASPPRecovered, @SMPCompensation, @OSPPCompensation ")
            SQLstring.Append(", @SAPCompensation, @ASPPCompensation, @CISDeductions, @NICHoliday, @NoPay, @IsFinal, @NoFuturePay, @NoFuturePayFrom, @NoFuturePayTo, @EmpAllowance ) ")

            ' This loop adds parameters without clearing them, so a fresh command for each row
            ' keeps one row's values off the next.
            CommandIPP = New OleDb.OleDbCommand
            CommandIPP.Connection = OpenIPPConnection()
            CommandIPP.CommandText = SQLstring.ToString()

            With EpsRow
                'Convert each value to the right type and hand it to the IPP command parameter collection
                CommandIPP.Parameters.AddWithValue("TaxYear", DataUtilities.GetSafeLong(.Item("TaxYear")) - 1)
                CommandIPP.Parameters.AddWithValue("Period", DataUtilities.GetSafeLong(.Item("TaxMonth")))
                CommandIPP.Parameters.AddWithValue("DateSent", DataUtilities.GetSafeDateTime(.Item("DateSent")))
                CommandIPP.Parameters.AddWithValue("Advance", DataUtilities.GetSafeDecimal(.Item("AdvanceFromHMRC")))
                CommandIPP.Parameters.AddWithValue("SSPRecovered", DataUtilities.GetSafeDecimal(.Item("SSPRecovered")))
                CommandIPP.Parameters.AddWithValue("SMPRecovered", DataUtilities.GetSafeDecimal(.Item("SMPRecovered")))
                CommandIPP.Parameters.AddWithValue("OSPPRecovered", DataUtilities.GetSafeDecimal(.Item("OSPPRecovered")))
                CommandIPP.Parameters.AddWithValue("SAPRecovered", DataUtilities.GetSafeDecimal(.Item("SAPRecovered")))
                CommandIPP.Parameters.AddWithValue("ASPPRecovered", DataUtilities.GetSafeDecimal(.Item("ASPPRecovered")))
                CommandIPP.Parameters.AddWithValue("SMPCompensation", DataUtilities.GetSafeDecimal(.Item("SMPCompensation")))
                CommandIPP.Parameters.AddWithValue("OSPPCompensation", DataUtilities.GetSafeDecimal(.Item("OSPPCompensation")))
                CommandIPP.Parameters.AddWithValue("SAPCompensation", DataUtilities.GetSafeDecimal(.Item("SAPCompensation")))
                CommandIPP.Parameters.AddWithValue("ASPPCompensation", DataUtilities.GetSafeDecimal(.Item("ASPPCompensation")))
                CommandIPP.Parameters.AddWithValue("CISDeductions", DataUtilities.GetSafeDecimal(.Item("CISDeductions")))
                CommandIPP.Parameters.AddWithValue("NICHoliday", DataUtilities.GetSafeDecimal(.Item("NICHolidays")))
                CommandIPP.Parameters.AddWithValue("NoPay", DataUtilities.GetSafeBoolean(.Item("NoPayment")))
                CommandIPP.Parameters.AddWithValue("IsFinal", DataUtilities.GetSafeBoolean(.Item("FinalForYear")))

                CommandIPP.Parameters.AddWithValue("NoFuturePay", DataUtilities.GetSafeBoolean(.Item("NoFuturePayment")))

                ' The no-future-payment dates are copied only when that flag is set. Otherwise
                ' both are written as null, so the parameter count stays the same.
                If DataUtilities.GetSafeBoolean(.Item("NoFuturePayment")) Then
                    CommandIPP.Parameters.AddWithValue("NoFuturePayFrom", DataUtilities.GetSafeDateTime(.Item("NoFuturePaymentStart")))
                    CommandIPP.Parameters.AddWithValue("NoFuturePayTo", DataUtilities.GetSafeDateTime(.Item("NoFuturePaymentEnd")))
                Else
                    CommandIPP.Parameters.AddWithValue("NoFuturePayFrom", DBNull.Value)
                    CommandIPP.Parameters.AddWithValue("NoFuturePayTo", DBNull.Value)
                End If

                ' Employment allowance codes are remapped: PM -1 becomes 0, PM 0 becomes 2, and PM
                ' 1 stays 1. The remapped value is added last, matching @EmpAllowance at the end
                ' of the VALUES list.
                Select Case DataUtilities.GetSafeLong(.Item("EmploymentAllowance"))
                    Case -1
                        CommandIPP.Parameters.AddWithValue("EmpAllowance", DataUtilities.GetSafeLong(0))
                    Case 0
                        CommandIPP.Parameters.AddWithValue("EmpAllowance", DataUtilities.GetSafeLong(2))
                    Case 1
                        CommandIPP.Parameters.AddWithValue("EmpAllowance", DataUtilities.GetSafeLong(1))
                End Select

            End With

            Try
                'Create IPP records
                CommandIPP.ExecuteNonQuery()

            Catch cex As ExceptionHandler.ConversionException
                ExceptionLogger.LogException(cex)
            Catch sqlEx As OleDbException
                Throw New ExceptionHandler.ConversionException(sqlEx.ToString, sqlEx, CommandIPP.Connection.ConnectionString, CommandIPP.Connection.State.ToString, CommandIPP.CommandText, "Brarozo.App.Conversion.Business.SimpleTypes: ConvertRTI_EPSdata()")
            Catch ex As Exception
                Throw New ExceptionHandler.ConversionException(ex.ToString, ex, CommandIPP.Connection.ConnectionString, CommandIPP.Connection.State.ToString, CommandIPP.CommandText, "Brarozo.App.Conversion.Business.SimpleTypes: ConvertRTI_EPSdata()")
            End Try
        Next

        ' The data tables are dropped and the commands and adapters disposed. A disposal failure
        ' is only logged and does not change the result.
        Try
            PMdata = Nothing
            PMEpsData = Nothing

            CommandPM.Dispose()
            PMRtiEpsDataAdapter.Dispose()

            CommandIPP.Dispose()
            RtiEpsDataAdapter.Dispose()
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
        Finally
            CommandPM = Nothing
            PMRtiEpsDataAdapter = Nothing

            CommandIPP = Nothing
            RtiEpsDataAdapter = Nothing
        End Try

        ' Reached whenever nothing was thrown, so True does not mean that any rows were found.
        result = True

        Return result
    End Function

    ''' <summary>
    ''' Copies successful FPS history, then builds per-employee NI records. Each RTIAuditFPS record
    ''' with status 1 and destination 1 becomes an "FPS" RTIAudit row with its totals. Next, for
    ''' every PM employee, the NI letter slots P3, P2, P1 and current are queried in that order, and
    ''' each non-blank slot yields one row numbered from 1. Those rows are inserted into
    ''' EmployeeFPSNIRecords under the IPP employee number. Failures set result to False; failed
    ''' opens are logged and work continues, while other errors are wrapped and thrown.
    ''' </summary>
    Private Function ConvertRTI_FPSdata() As Boolean
        Dim result As Boolean = True
        'this proc uses the CorrelationID from the RTIAuditFPS table to create it's partner records in the IPP RTIAudit table.
        'A status of 1 = successful submission.
        'No destination type will be of only one value at this stage but it's worth including in the select for the future.

        'hold the dataset from PM in PMdata
        'this workhorse will prepare the insert statement in SQLstring.

        Dim CommandPM As New OleDb.OleDbCommand
        Dim CommandIPP As New OleDb.OleDbCommand
        Dim PMdata As New DataTable
        Dim SQLstring As New StringBuilder
        Dim PMRtiFpsDataAdapter As New OleDb.OleDbDataAdapter
        Dim taxYear As New Integer

        Dim index As Integer

        'Get the current tax year from STAT. We will use this value to grab only relevant records
        'so that we don't confuse the field, firstly in the main query and secondly when we add data back
        taxYear = GetCurrentPMTaxYear()

        ' Besides the audit keys, the FPS totals for employees paid, tax, NI and student loan are
        ' selected so they can be copied onto the audit row.
        SQLstring.Append("SELECT [SubmissionDate], [DestinationType], [SubmissionStatus], [CorrelationID], [TaxYear], [PayFrequency], [PayPeriod] ")
        SQLstring.Append(", [NoOfEmployeesPaid], [TotalTax], [TotalErsNI], [TotalEesNI], [TotalStudentLoan], [FinalForYear] ")
        SQLstring.Append("FROM RTIAuditFPS ")
        SQLstring.Append("WHERE [SubmissionStatus] = 1 ")
        SQLstring.Append("AND [DestinationType] = 1 ")
        If taxYear > 0 Then
            SQLstring.Append("AND [TaxYear] = " & taxYear.ToString)
        End If
        'if [SubmissionStatus] = 1 then the record is successful. There are no fail, corrected or reset options in PAYE Master
        'we are only interested in PM successful records

        Try
            CommandPM.Connection = OpenPMConnection()
            CommandPM.CommandText = SQLstring.ToString()
            PMRtiFpsDataAdapter.SelectCommand = CommandPM
            PMRtiFpsDataAdapter.Fill(PMdata)
        Catch cex As ExceptionHandler.ConversionException
            result = False
            ExceptionLogger.LogException(cex)
        Catch sqlEx As OleDbException
            result = False
            Throw New ExceptionHandler.ConversionException(sqlEx.ToString, sqlEx, CommandPM.Connection.ConnectionString, CommandPM.Connection.State.ToString, CommandPM.CommandText, "Brarozo.App.Conversion.Business.SimpleTypes: ConvertRTI_FPSdata()")
        Catch ex As Exception
            result = False
            Throw New ExceptionHandler.ConversionException(ex.ToString, ex, CommandPM.Connection.ConnectionString, CommandPM.Connection.State.ToString, CommandPM.CommandText, "Brarozo.App.Conversion.Business.SimpleTypes: ConvertRTI_FPSdata()")
        End Try

        Dim PeriodNames(12) As String
        PeriodNames(0) = ""
        PeriodNames(1) = "April"
        PeriodNames(2) = "May"
        PeriodNames(3) = "June"
        PeriodNames(4) = "July"
        PeriodNames(5) = "August"
        PeriodNames(6) = "September"
        PeriodNames(7) = "October"
        PeriodNames(8) = "November"
        PeriodNames(9) = "December"
        PeriodNames(10) = "January"
        PeriodNames(11) = "February"
        PeriodNames(12) = "March"

        'Add audit header values
        CommandIPP.Connection = OpenIPPConnection()
        For index = 0 To PMdata.Rows.Count - 1
            'Reset
            SQLstring.Length = 0
            ' Reset for each row, so a weekly row after a monthly one does not inherit the offset
            ' or the month name.
            Dim PeriodOffset As Short = 0
            Dim PayPeriodText As String = "0"

            With PMdata.Rows(index)
                'Monthly submissions get the month name and the monthly period offset

                If .Item("PayFrequency").ToString = "M" Then
                    ' For a monthly FPS, the trimmed PayPeriod indexes the month names, so 12
                    ' gives "March". Other frequencies keep the text "0" and no offset.
                    PayPeriodText = PeriodNames(CInt(Trim(.Item("PayPeriod").ToString)))
                    PeriodOffset = 100
                End If

                SQLstring.Append("INSERT INTO RTIAudit ( ")
                SQLstring.Append("  [CorrelationID], [UserFullName], [SubmissionDate], [SubmissionType], [EntryType], [SubmissionStatus], [PayrollMonth] ")
                SQLstring.Append(", [NoEmployeesPaidInPeriod], [Tax], [TotalEmployersNI], [TotalEmployeesNI], [TotalStudentLoan], [Period], [IsFinal] ")
                SQLstring.Append(" ) VALUES (?, ?, ?, ?, ?, ?, ?")
                SQLstring.Append(", ?, ?, ?, ?, ?, ?, ?")

                SQLstring.Append(" ) ")

                CommandIPP.Parameters.Clear()
                CommandIPP.Parameters.AddWithValue("CorrelationID", Left(.Item("CorrelationID").ToString, 50))
                CommandIPP.Parameters.AddWithValue("UserFullName", "PAYE-Master")
                CommandIPP.Parameters.AddWithValue("SubmissionDate", .Item("SubmissionDate").ToString)
                CommandIPP.Parameters.AddWithValue("SubmissionType", "FPS")
                CommandIPP.Parameters.AddWithValue("EntryType", "Live")
                CommandIPP.Parameters.AddWithValue("SubmissionStatus", "Successful")
                CommandIPP.Parameters.AddWithValue("PayrollMonth", PayPeriodText)
                ' ValueOrNull writes empty totals as DBNull rather than zero.
                CommandIPP.Parameters.AddWithValue("NoEmployeesPaidInPeriod", ValueOrNull(.Item("NoOfEmployeesPaid")))
                CommandIPP.Parameters.AddWithValue("Tax", ValueOrNull(.Item("TotalTax")))
                CommandIPP.Parameters.AddWithValue("TotalEmployersNI", ValueOrNull(.Item("TotalErsNI")))
                CommandIPP.Parameters.AddWithValue("TotalEmployeesNI", ValueOrNull(.Item("TotalEesNI")))
                CommandIPP.Parameters.AddWithValue("TotalStudentLoan", ValueOrNull(.Item("TotalStudentLoan")))
                ' Worked example: TaxYear 2016 with monthly period 12 gives 2015000 + 100 + 12 =
                ' 2015112. Weekly period 12 gives 2015012.
                CommandIPP.Parameters.AddWithValue("Period", ((CInt(.Item("TaxYear").ToString) - 1) * 1000 + PeriodOffset + CInt(.Item("PayPeriod").ToString)))
                CommandIPP.Parameters.AddWithValue("IsFinal", CBool(.Item("FinalForYear")))
            End With

            Try
                CommandIPP.CommandText = SQLstring.ToString
                CommandIPP.ExecuteNonQuery()
            Catch cex As ExceptionHandler.ConversionException
                result = False
                ExceptionLogger.LogException(cex)
            Catch sqlEx As OleDbException
                result = False
                Throw New ExceptionHandler.ConversionException(sqlEx.ToString, sqlEx, CommandIPP.Connection.ConnectionString, CommandIPP.Connection.State.ToString, CommandIPP.CommandText, "Brarozo.App.Conversion.Business.SimpleTypes: ConvertRTI_FPSdata()")
            Catch ex As Exception
                result = False
                Throw New ExceptionHandler.ConversionException(ex.ToString, ex, CommandIPP.Connection.ConnectionString, CommandIPP.Connection.State.ToString, CommandIPP.CommandText, "Brarozo.App.Conversion.Business.SimpleTypes: ConvertRTI_FPSdata()")
            End Try
            'End loop
        Next

        '=================
        'Build the EmployeeFPSNIRecords table

        'Load in the emp table and loop through the employees.
        'For each EmpNo collect the NI figures for each NI letter in use.
        Dim index0 As Integer
        Dim empTable As DataTable
        Dim data As OleDbDataReader
        Dim empData As String
        ' Collects NI rows for all employees. Each Load appends rows from a query with the same
        ' columns, so the table grows across employees and letter slots before anything is
        ' inserted.
        Dim NIDataTable As New DataTable

        'NI letters are numbered in order of occurrence, P3 first, then P2, P1 and the current letter.

        Try
            '======================= SUBMIT NI DATA ===
            ' First, extract the NI figures from PM
            ' Second, insert them into the IPP file.

            CommandPM.Connection = OpenPMConnection()
            ' Every PM employee is scanned, whether or not they have history. A slot query that
            ' returns nothing adds no row.
            CommandPM.CommandText = "SELECT EmpNo from Emp"
            empTable = New DataTable
            data = CommandPM.ExecuteReader
            empTable.Load(data)
            data.Close()

            'loop through each employee
            Dim NiCounter As Integer = 0
            Dim NILetterNoAdditional As Integer
            For Each empRow As DataRow In empTable.Rows
                NILetterNoAdditional = 0
                ' NiCounter starts at the row count before this employee, so each check below can
                ' tell whether the last query added a row.
                NiCounter = NIDataTable.Rows.Count

                empData = empRow.Item("EmpNo").ToString

                'First check if any data exists for P3.
                CommandPM.CommandText = GetNIDataSQL(empData, "P3")

                'We only want the latest figures - IE - where the ID in historic pay period is greatest
                data = CommandPM.ExecuteReader

                NIDataTable.Load(data)
                data.Close()

                'if there is additional NI data to add, do so now
                If NIDataTable.Rows.Count > NiCounter Then
                    NILetterNoAdditional += 1
                    ' The NILetterNo column comes from a literal in the query, so it is made
                    ' writable before the number is stored.
                    NIDataTable.Columns("NILetterNo").ReadOnly = False
                    ' Numbers follow the order in which letters appear for this employee. For
                    ' example, a blank P3, a letter in P2, a blank P1 and a current letter give 1
                    ' to the P2 row and 2 to the current row. Only the last row added receives the
                    ' number.
                    NIDataTable.Rows(NIDataTable.Rows.Count - 1).Item("NILetterNo") = NILetterNoAdditional
                    NiCounter += 1
                End If

                CommandPM.CommandText = GetNIDataSQL(empData, "P2")
                data = CommandPM.ExecuteReader

                NIDataTable.Load(data)
                data.Close()

                'if there is additional NI data to add, do so now
                If NIDataTable.Rows.Count > NiCounter Then
                    NILetterNoAdditional += 1
                    NIDataTable.Columns("NILetterNo").ReadOnly = False
                    NIDataTable.Rows(NIDataTable.Rows.Count - 1).Item("NILetterNo") = NILetterNoAdditional
                    NiCounter += 1
                End If

                CommandPM.CommandText = GetNIDataSQL(empData, "P1")
                data = CommandPM.ExecuteReader

                NIDataTable.Load(data)
                data.Close()

                'if there is additional NI data to add, do so now
                If NIDataTable.Rows.Count > NiCounter Then
                    NILetterNoAdditional += 1
                    NIDataTable.Columns("NILetterNo").ReadOnly = False
                    NIDataTable.Rows(NIDataTable.Rows.Count - 1).Item("NILetterNo") = NILetterNoAdditional
                    NiCounter += 1
                End If

                ' An empty suffix selects the current-year letter and NI columns rather than one
                ' of the P slots.
                CommandPM.CommandText = GetNIDataSQL(empData, "")
                data = CommandPM.ExecuteReader

                NIDataTable.Load(data)
                data.Close()

                'if there is additional NI data to add, do so now
                If NIDataTable.Rows.Count > NiCounter Then
                    NILetterNoAdditional += 1
                    NIDataTable.Columns("NILetterNo").ReadOnly = False
                    NIDataTable.Rows(NIDataTable.Rows.Count - 1).Item("NILetterNo") = NILetterNoAdditional
                    NiCounter += 1
                End If
            Next
        Catch cex As ExceptionHandler.ConversionException
            result = False
            ExceptionLogger.LogException(cex)
        Catch sqlEx As OleDbException
            result = False
            Throw New ExceptionHandler.ConversionException(sqlEx.ToString, sqlEx, CommandPM.Connection.ConnectionString, CommandPM.Connection.State.ToString, CommandPM.CommandText, "Brarozo.App.Conversion.Business.SimpleTypes: ConvertRTI_FPSdata()")
        Catch ex As Exception
            result = False
            Throw New ExceptionHandler.ConversionException(ex.ToString, ex, CommandPM.Connection.ConnectionString, CommandPM.Connection.State.ToString, CommandPM.CommandText, "Brarozo.App.Conversion.Business.SimpleTypes: ConvertRTI_FPSdata()")
        End Try

        'Add the NI data into ipp
        CommandIPP.Connection = OpenIPPConnection()

        ' Rows whose employee has no match in IPP Employees get 0 from GetEmployeeNo and are
        ' skipped. Each lookup reopens the shared IPP connection that CommandIPP also uses; this
        ' works here because no reader is open on it at that point.
        For index0 = 0 To NIDataTable.Rows.Count - 1
            Dim EmployeeNo As Long

            EmployeeNo = GetEmployeeNo(NIDataTable.Rows(index0).Item("EmployeeNumber").ToString)
            If EmployeeNo > 0 Then
                'Reset
                SQLstring.Length = 0

                'Open table
                SQLstring.Append("INSERT INTO EmployeeFPSNIRecords ( ")

                SQLstring.Append(" [EmployeeNo], [PeriodNo], [NILetterNo], [NILetter], [GrossNiable], [AtLEL] ")
                SQLstring.Append(", [LELtoPT], [PTtoUAC], [UACtoUEL], [EmployerTP], [EmployerYTD],  [EmployeeYTD], [EmployeeTP], [GrossNIableYTD] ")
                SQLstring.Append(" ) VALUES (?, ?, ?, ?, ?, ?")
                SQLstring.Append(", ?, ?, ?, ?, ?, ?, ?, ?")
                SQLstring.Append(" ) ")

                CommandIPP.Parameters.Clear()

                With NIDataTable.Rows(index0)
                    'Monthly periods get the monthly period offset
                    Dim PeriodOffset As Int16 = 0

                    If .Item("PayFrequency").ToString = "M" Then
                        PeriodOffset = 100
                    End If
                    CommandIPP.Parameters.AddWithValue("EmployeeNo", EmployeeNo)
                    ' Same period coding as the audit rows: pay year 2016 with monthly tax period
                    ' 4 gives 2015104.
                    CommandIPP.Parameters.AddWithValue("PeriodNo", ((CInt(.Item("PayYear").ToString) - 1) * 1000 + PeriodOffset + CInt(.Item("PayTaxPeriod").ToString)))
                    CommandIPP.Parameters.AddWithValue("NILetterNo", ValueOrNull(.Item("NILetterNo")))
                    CommandIPP.Parameters.AddWithValue("NILetter", .Item("NILetter").ToString)
                    ' GrossNiable and GrossNIableYTD both take the PM year-to-date figure. The
                    ' employer and employee this-period fields take the same YTD values as their
                    ' YTD counterparts.
                    CommandIPP.Parameters.AddWithValue("GrossNiable", ValueOrNull(.Item("GrossNIableYTD")))
                    CommandIPP.Parameters.AddWithValue("AtLEL", ValueOrNull(.Item("ATLEL")))
                    CommandIPP.Parameters.AddWithValue("LELtoPT", ValueOrNull(.Item("LELToPT")))
                    CommandIPP.Parameters.AddWithValue("PTtoUAC", ValueOrNull(.Item("PTtoUAC")))
                    CommandIPP.Parameters.AddWithValue("UACtoUEL", ValueOrNull(.Item("UACtoUEL")))
                    CommandIPP.Parameters.AddWithValue("EmployerTP", ValueOrNull(.Item("EmployerYTD")))
                    CommandIPP.Parameters.AddWithValue("EmployerYTD", ValueOrNull(.Item("EmployerYTD")))
                    CommandIPP.Parameters.AddWithValue("EmployeeYTD", ValueOrNull(.Item("EmployeeYTD")))
                    CommandIPP.Parameters.AddWithValue("EmployeeTP", ValueOrNull(.Item("EmployeeYTD")))
                    CommandIPP.Parameters.AddWithValue("GrossNIableYTD", ValueOrNull(.Item("GrossNIableYTD")))
                End With

                Try
                    'Create IPP records
                    CommandIPP.CommandText = SQLstring.ToString()
                    CommandIPP.ExecuteNonQuery()
                Catch cex As ExceptionHandler.ConversionException
                    result = False
                    ExceptionLogger.LogException(cex)
                Catch sqlEx As OleDbException
                    result = False
                    Throw New ExceptionHandler.ConversionException(sqlEx.ToString, sqlEx, CommandIPP.Connection.ConnectionString, CommandIPP.Connection.State.ToString, CommandIPP.CommandText, "Brarozo.App.Conversion.Business.SimpleTypes: ConvertRTI_FPSdata()")
                Catch ex As Exception
                    result = False
                    Throw New ExceptionHandler.ConversionException(ex.ToString, ex, CommandIPP.Connection.ConnectionString, CommandIPP.Connection.State.ToString, CommandIPP.CommandText, "Brarozo.App.Conversion.Business.SimpleTypes: ConvertRTI_FPSdata()")
                End Try
            End If
        Next

        ' Disposal failures here are logged and also turn the result to False, unlike in the EPS
        ' conversion.
        Try
            PMdata = Nothing
            NIDataTable = Nothing

            CommandPM.Dispose()
            PMRtiFpsDataAdapter.Dispose()

            CommandIPP.Dispose()
        Catch ex As Exception
            result = False
            ExceptionLogger.LogException(ex)
        Finally
            CommandPM = Nothing
            PMRtiFpsDataAdapter = Nothing

            CommandIPP = Nothing
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Builds the NI query for one employee and one letter slot by writing the slot suffix into
    ''' every "&lt;period&gt;" placeholder. "P3" gives columns such as NILettP3, NI1ATDP3 and
    ''' P3Earnings1dTD, while "" gives the current ones. Only rows with a non-blank letter and with
    ''' the pay date of the employee's highest-ID historic pay period are returned, so an unused
    ''' slot yields nothing. The employee number is joined in as text and must be numeric.
    ''' </summary>
    Private Function GetNIDataSQL(ByVal EmpNo As String, ByVal Period As String) As String

        Dim SQLstring As New StringBuilder

        SQLstring.Append("SELECT ")
        SQLstring.Append("Emp.EmpNo as EmployeeNumber, ")
        ' NILetterNo starts as an empty text literal. The caller fills it in once it knows the row
        ' exists.
        SQLstring.Append("'' as NILetterNo, ")
        SQLstring.Append("TRIM(EMP.NILett<period>) as NILetter, ")
        SQLstring.Append("EMP.NI1ATD<period> as ATLEL, ")
        SQLstring.Append("EMP.NI1BTD<period> as LELToPT, ")
        SQLstring.Append("EMP.NI1CTD<period> as PTtoUAC, ")
        SQLstring.Append("EmployeeNIEarnings.<period>Earnings1dTD as UACtoUEL, ")
        SQLstring.Append("EMP.NIEETD<period> as EmployeeYTD, ")
        SQLstring.Append("EMP.NIERTD<period> as EmployerYTD, ")
        SQLstring.Append("EMP.NIPayTD<period> as GrossNIableYTD, ")
        SQLstring.Append("HistoricPayPeriod.paydate,HistoricPayPeriod.payfrequency,HistoricPayPeriod.payyear,HistoricPayPeriod.PayTaxPeriod ")
        SQLstring.Append("FROM (HistoricPayPeriod INNER JOIN EMP ON HistoricPayPeriod.EmployeeNumber = EMP.EmpNo) INNER JOIN EmployeeNIEarnings ON EMP.EmpNo = EmployeeNIEarnings.EmployeeID ")

        SQLstring.Append("WHERE Emp.EmpNo = " & EmpNo & " AND (((Trim(EMP.NILett<period>))<>'') AND ((HistoricPayPeriod.paydate) In (SELECT TOP 1 paydate FROM HistoricPayPeriod WHERE EmployeeNumber=Emp.EmpNo ORDER BY ID DESC)));")
        ' Replace changes every occurrence of the placeholder, so the column names and the letter
        ' test in the WHERE clause all use the same slot.
        SQLstring.Replace("<period>", Period)


        Return SQLstring.ToString
    End Function


    ''' <summary>
    ''' Copies successful EYU records for the current PM tax year. Each RTIAuditEYU record with
    ''' status 1 and destination 1 produces two IPP rows. One is a detail row in RTIEYUAudit with
    ''' tax, statutory payments, pension and up to four NI letter groups. The other is an "EYU"
    ''' header in RTIAudit with zero totals and the employee's code and name. A failed PM open is
    ''' logged and leaves nothing to copy. Insert errors are wrapped and thrown; otherwise the
    ''' result is True.
    ''' </summary>
    Private Function ConvertRTI_EYUdata() As Boolean
        Dim result As Boolean = False
        'this proc uses the CorrelationID from the RTIAuditEYU table to create it's partner records in the IPP RTIEYUAudit and RTIAudit tables
        'A status of 1 = successful submission.
        'No destination type will be of only one value at this stage but it's worth including in the select for the future.

        Dim CommandPM As New OleDb.OleDbCommand
        Dim CommandIPP As New OleDb.OleDbCommand
        Dim PMdata As New DataTable
        Dim SQLstring As New StringBuilder
        Dim PMRtiEYUDataAdapter As New OleDb.OleDbDataAdapter
        Dim taxYear As New Integer

        'Get the current tax year from STAT. We will use this value to grab only relevant records
        'so that we don't confuse the field, firstly in the main query and secondly when we add data back
        taxYear = GetCurrentPMTaxYear()

        SQLstring.Append("SELECT [SubmissionDate], [DestinationType], [SubmissionStatus], [CorrelationID], [TaxYear], [EmpId], [Surname], [Forename], [TaxCode], [GrTaxablePay], [Tax] ")
        SQLstring.Append(", [NiLetter1], [NILetter2], [NILetter3], [NiLetter4] ")
        SQLstring.Append(", [EmpeeNIC1], [EmpeeNIC2], [EmpeeNIC3], [EmpeeNIC4] ")
        SQLstring.Append(", [EmperNIC1], [EmperNIC2], [EmperNIC3], [EmperNIC4] ")
        SQLstring.Append(", [EarningsToLEL1], [EarningsToLEL2], [EarningsToLEL3], [EarningsToLEL4] ")
        SQLstring.Append(", [LELToThr1], [LELToThr2], [LELToThr3], [LELToThr4] ")
        SQLstring.Append(", [ThrToUAP1], [ThrToUAP2], [ThrToUAP3], [ThrToUAP4] ")
        SQLstring.Append(", [UAPToUEL1], [UAPToUEL2], [UAPToUEL3], [UAPToUEL4] ")
        SQLstring.Append(", [SSP], [SMP], [OSPP], [ASPP], [SAP], [SLoanRec], [NIPay1], [NIPay2], [NIPay3], [NIPay4], [GrossPension], [NetPension], [TrivComAmount] ")
        SQLstring.Append("FROM RTIAuditEYU ")
        SQLstring.Append("WHERE [SubmissionStatus] = 1 ")
        SQLstring.Append("AND [DestinationType] = 1 ")
        If taxYear > 0 Then
            SQLstring.Append("AND [TaxYear] = " & taxYear.ToString)
        End If
        'if [SubmissionStatus] = 1 then the record is successful. There are no fail, corrected or reset options in PAYE Master
        'we are only interested in PM successful records

        Try
            CommandPM.Connection = OpenPMConnection()
            CommandPM.CommandText = SQLstring.ToString()
            PMRtiEYUDataAdapter.SelectCommand = CommandPM
            PMRtiEYUDataAdapter.Fill(PMdata)
        Catch cex As ExceptionHandler.ConversionException
            ExceptionLogger.LogException(cex)
        Catch sqlEx As OleDbException
            Throw New ExceptionHandler.ConversionException(sqlEx.ToString, sqlEx, CommandPM.Connection.ConnectionString, CommandPM.Connection.State.ToString, CommandPM.CommandText, "Brarozo.App.Conversion.Business.SimpleTypes: ConvertRTI_EYUdata()")
        Catch ex As Exception
            Throw New ExceptionHandler.ConversionException(ex.ToString, ex, CommandPM.Connection.ConnectionString, CommandPM.Connection.State.ToString, CommandPM.CommandText, "Brarozo.App.Conversion.Business.SimpleTypes: ConvertRTI_EYUdata()")
        End Try

        'Add audit header values
        For Each EYUrow As DataRow In PMdata.Rows
            'Open command object
            CommandIPP = New OleDb.OleDbCommand
            ' A new command for each insert stops one statement's named parameters from piling
            ' onto the next.
            CommandIPP.Connection = OpenIPPConnection()

            'Reset
            SQLstring.Length = 0

            'Open table
            SQLstring.Append("INSERT INTO RTIEYUAudit ( ")
            SQLstring.Append("  [CorrelationID], [TaxCode], [StudentLoan], [SSP], [OSPP], [ASPP], [TaxableGross], [TaxPaid], [SMP], [SAP] ")
            SQLstring.Append(", [Let1Letter], [Let1NI1A], [Let1NI1B], [Let1NI1C], [Let1NI1D], [Let1EmployerNI], [Let1EmployeeNI] ")
            SQLstring.Append(", [Let2Letter], [Let2NI1A], [Let2NI1B], [Let2NI1C], [Let2NI1D], [Let2EmployerNI], [Let2EmployeeNI] ")
            SQLstring.Append(", [Let3Letter], [Let3NI1A], [Let3NI1B], [Let3NI1C], [Let3NI1D], [Let3EmployerNI], [Let3EmployeeNI] ")
            SQLstring.Append(", [Let4Letter], [Let4NI1A], [Let4NI1B], [Let4NI1C], [Let4NI1D], [Let4EmployerNI], [Let4EmployeeNI] ")
            SQLstring.Append(", [GrossPension], [NetPension], [TrivComPayment], [TrivComPaymentType], [BenefitsTaxed], [SCONNo], [PmtNonInd] ")
            SQLstring.Append(", [Let1NIableGr], [Let2NIableGr], [Let3NIableGr], [Let4NIableGr]  ")
            SQLstring.Append(" ) VALUES (")

            SQLstring.Append("  @CorrelationID, @TaxCode, @StudentloanRec, @SSP, @OSPP, @ASPP, @GrTaxablePay, @Tax, @SMP, @SAP ")
            ' Each NI letter group maps EarningsToLEL, LELToThr, ThrToUAP and UAPToUEL onto NI1A
            ' to NI1D. Employer and employee contributions map onto EmployerNI and EmployeeNI.
            ' NIPay1 to NIPay4 at the end fill Let1NIableGr to Let4NIableGr.
            SQLstring.Append(", @NILetter1, @EarningsToLeL1, @LELToThr1, @ThrToUAP1, @UAPToUEL1, @EmperNIC1, @EmpeeNIC1 ")
            SQLstring.Append(", @NILetter2, @EarningsToLeL2, @LELToThr2, @ThrToUAP2, @UAPToUEL2, @EmperNIC2, @EmpeeNIC2 ")
            SQLstring.Append(", @NILetter3, @EarningsToLeL3, @LELToThr3, @ThrToUAP3, @UAPToUEL3, @EmperNIC3, @EmpeeNIC3 ")
            SQLstring.Append(", @NILetter4, @EarningsToLeL4, @LELToThr4, @ThrToUAP4, @UAPToUEL4, @EmperNIC4, @EmpeeNIC4 ")
            SQLstring.Append(", @GrossPension, @NetPension, @TrivComPayment, @TrivComPaymentType, @BenefitsTaxed, @SCONNo, @PmtNonInd, @NIPay1, @NIPay2, @NIPay3, @NIPay4 ")

            SQLstring.Append(" ) ")

            ' Jet binds these @ markers by position, so the AddWithValue calls below must follow
            ' this VALUES order exactly.
            CommandIPP.CommandText = SQLstring.ToString

            With EYUrow
                'Convert each value to the right type and hand it to the IPP command parameter collection
                CommandIPP.Parameters.AddWithValue("CorrelationId", DataUtilities.GetSafeString(.Item("CorrelationID")))
                CommandIPP.Parameters.AddWithValue("TaxCode", DataUtilities.GetSafeString(.Item("TaxCode").ToString))
                CommandIPP.Parameters.AddWithValue("StudentloanRec", DataUtilities.GetSafeDecimal(.Item("SLoanRec")))
                CommandIPP.Parameters.AddWithValue("SSP", DataUtilities.GetSafeDecimal(.Item("SSP")))
                CommandIPP.Parameters.AddWithValue("OSPP", DataUtilities.GetSafeDecimal(.Item("OSPP")))
                CommandIPP.Parameters.AddWithValue("ASPP", DataUtilities.GetSafeDecimal(.Item("ASPP")))
                CommandIPP.Parameters.AddWithValue("GrTaxablePay", DataUtilities.GetSafeDecimal(.Item("GrTaxablePay")))
                CommandIPP.Parameters.AddWithValue("Tax", DataUtilities.GetSafeDecimal(.Item("Tax")))
                CommandIPP.Parameters.AddWithValue("SMP", DataUtilities.GetSafeDecimal(.Item("SMP")))
                CommandIPP.Parameters.AddWithValue("SAP", DataUtilities.GetSafeDecimal(.Item("SAP")))
                CommandIPP.Parameters.AddWithValue("NILetter1", DataUtilities.GetSafeString(.Item("NILetter1")))
                CommandIPP.Parameters.AddWithValue("EarningsToLeL1", DataUtilities.GetSafeDecimal(.Item("EarningsToLeL1")))
                CommandIPP.Parameters.AddWithValue("LELToThr1", DataUtilities.GetSafeDecimal(.Item("LELToThr1")))
                CommandIPP.Parameters.AddWithValue("ThrToUAP1", DataUtilities.GetSafeDecimal(.Item("ThrToUAP1")))
                CommandIPP.Parameters.AddWithValue("UAPToUEL1", DataUtilities.GetSafeDecimal(.Item("UAPToUEL1")))
                CommandIPP.Parameters.AddWithValue("EmperNIC1", DataUtilities.GetSafeDecimal(.Item("EmperNIC1")))
                CommandIPP.Parameters.AddWithValue("EmpeeNIC1", DataUtilities.GetSafeDecimal(.Item("EmpeeNIC1")))
                CommandIPP.Parameters.AddWithValue("NILetter2", DataUtilities.GetSafeString(.Item("NILetter2")))
                CommandIPP.Parameters.AddWithValue("EarningsToLeL2", DataUtilities.GetSafeDecimal(.Item("EarningsToLeL2")))
                CommandIPP.Parameters.AddWithValue("LELToThr2", DataUtilities.GetSafeDecimal(.Item("LELToThr2")))
                CommandIPP.Parameters.AddWithValue("ThrToUAP2", DataUtilities.GetSafeDecimal(.Item("ThrToUAP2")))
                CommandIPP.Parameters.AddWithValue("UAPToUEL2", DataUtilities.GetSafeDecimal(.Item("UAPToUEL2")))
                CommandIPP.Parameters.AddWithValue("EmperNIC2", DataUtilities.GetSafeDecimal(.Item("EmperNIC2")))
                CommandIPP.Parameters.AddWithValue("EmpeeNIC2", DataUtilities.GetSafeDecimal(.Item("EmpeeNIC2")))
                CommandIPP.Parameters.AddWithValue("NILetter3", DataUtilities.GetSafeString(.Item("NILetter3")))
                CommandIPP.Parameters.AddWithValue("EarningsToLeL3", DataUtilities.GetSafeDecimal(.Item("EarningsToLeL3")))
                CommandIPP.Parameters.AddWithValue("LELToThr3", DataUtilities.GetSafeDecimal(.Item("LELToThr3")))
                CommandIPP.Parameters.AddWithValue("ThrToUAP3", DataUtilities.GetSafeDecimal(.Item("ThrToUAP3")))
                CommandIPP.Parameters.AddWithValue("UAPToUEL3", DataUtilities.GetSafeDecimal(.Item("UAPToUEL3")))
                CommandIPP.Parameters.AddWithValue("EmperNIC3", DataUtilities.GetSafeDecimal(.Item("EmperNIC3")))
                CommandIPP.Parameters.AddWithValue("EmpeeNIC3", DataUtilities.GetSafeDecimal(.Item("EmpeeNIC3")))
                CommandIPP.Parameters.AddWithValue("NILetter4", DataUtilities.GetSafeString(.Item("NILetter4")))
                CommandIPP.Parameters.AddWithValue("EarningsToLeL4", DataUtilities.GetSafeDecimal(.Item("EarningsToLeL4")))
                CommandIPP.Parameters.AddWithValue("LELToThr4", DataUtilities.GetSafeDecimal(.Item("LELToThr4")))
                CommandIPP.Parameters.AddWithValue("ThrToUAP4", DataUtilities.GetSafeDecimal(.Item("ThrToUAP4")))
                CommandIPP.Parameters.AddWithValue("UAPToUEL4", DataUtilities.GetSafeDecimal(.Item("UAPToUEL4")))
                CommandIPP.Parameters.AddWithValue("EmperNIC4", DataUtilities.GetSafeDecimal(.Item("EmperNIC4")))
                CommandIPP.Parameters.AddWithValue("EmpeeNIC4", DataUtilities.GetSafeDecimal(.Item("EmpeeNIC4")))
                CommandIPP.Parameters.AddWithValue("GrossPension", DataUtilities.GetSafeDecimal(.Item("GrossPension")))
                CommandIPP.Parameters.AddWithValue("NetPension", DataUtilities.GetSafeDecimal(.Item("NetPension")))
                CommandIPP.Parameters.AddWithValue("TrivComPayment", DataUtilities.GetSafeDecimal(.Item("TrivComAmount")))
                'If PM supports the Trivial Commutation type at some point in future releases, then replace the hard coded value below.
                CommandIPP.Parameters.AddWithValue("TrivComPaymentType", 1)
                'If PM supports the BenefitsTaxed and SCONNo fields at some point in future releases, then replace the hard coded values below.
                CommandIPP.Parameters.AddWithValue("BenefitsTaxed", 0.0)
                CommandIPP.Parameters.AddWithValue("SCONNo", "")
                ' The payment indicator is always written as False for converted records.
                CommandIPP.Parameters.AddWithValue("PmtNonInd", False)
                CommandIPP.Parameters.AddWithValue("NIPay1", DataUtilities.GetSafeDecimal(.Item("NIPay1")))
                CommandIPP.Parameters.AddWithValue("NIPay2", DataUtilities.GetSafeDecimal(.Item("NIPay2")))
                CommandIPP.Parameters.AddWithValue("NIPay3", DataUtilities.GetSafeDecimal(.Item("NIPay3")))
                CommandIPP.Parameters.AddWithValue("NIPay4", DataUtilities.GetSafeDecimal(.Item("NIPay4")))

            End With

            Try
                'Create IPP records
                CommandIPP.ExecuteNonQuery()
            Catch cex As ExceptionHandler.ConversionException
                ExceptionLogger.LogException(cex)
            Catch sqlEx As OleDbException
                Throw New ExceptionHandler.ConversionException(sqlEx.ToString, sqlEx, CommandIPP.Connection.ConnectionString, CommandIPP.Connection.State.ToString, CommandIPP.CommandText, "Brarozo.App.Conversion.Business.SimpleTypes: ConvertRTI_EYUdata()")
            Catch ex As Exception
                Throw New ExceptionHandler.ConversionException(ex.ToString, ex, CommandIPP.Connection.ConnectionString, CommandIPP.Connection.State.ToString, CommandIPP.CommandText, "Brarozo.App.Conversion.Business.SimpleTypes: ConvertRTI_EYUdata()")
            End Try

            'Open command object to add audit info
            CommandIPP = New OleDb.OleDbCommand
            CommandIPP.Connection = OpenIPPConnection()

            'Reset
            SQLstring.Length = 0

            'Open table
            SQLstring.Append("INSERT INTO RTIAudit ( ")
            SQLstring.Append("  [CorrelationID], [UserFullName], [SubmissionDate], [SubmissionType], [EntryType], [SubmissionStatus], [PayrollMonth], [NoEmployeesPaidInPeriod], [Tax] ")
            SQLstring.Append(", [TotalEmployersNI], [TotalEmployeesNI], [TotalStudentLoan], [Period], [IsFinal], [EmployeeCode], [EmployeeName], [EmpAllowValueSent] ")
            SQLstring.Append(" ) VALUES (")

            SQLstring.Append("  @CorrelationID, @UserFullName, @SubmissionDate, @SubmissionType, @EntryType, @SubmissionStatus, @PayrollMonth, @NoEmployeesPaidInPeriod, @Tax ")
            SQLstring.Append(", @TotalEmployersNI, @TotalEmployeesNI, @TotalStudentLoan, @Period, @IsFinal, @EmployeeCode, @EmployeeName, @EmpAllowValueSent ")

            SQLstring.Append(" ) ")

            CommandIPP.CommandText = SQLstring.ToString

            With EYUrow
                'Convert each value to the right type and hand it to the IPP command parameter collection
                CommandIPP.Parameters.AddWithValue("CorrelationId", DataUtilities.GetSafeString(.Item("CorrelationID")))
                CommandIPP.Parameters.AddWithValue("UserFullName", "PAYE-Master")
                CommandIPP.Parameters.AddWithValue("SubmissionDate", DataUtilities.GetSafeDateTime(.Item("SubmissionDate")))
                CommandIPP.Parameters.AddWithValue("SubmissionType", "EYU")
                CommandIPP.Parameters.AddWithValue("EntryType", "Live")
                CommandIPP.Parameters.AddWithValue("SubmissionStatus", "Successful")
                ' The header carries no month and zero totals; the figures live in the RTIEYUAudit
                ' detail row that shares its CorrelationID.
                CommandIPP.Parameters.AddWithValue("PayrollMonth", "0")
                CommandIPP.Parameters.AddWithValue("NoEmployeesPaidInPeriod", DataUtilities.GetSafeLong(0))
                CommandIPP.Parameters.AddWithValue("Tax", DataUtilities.GetSafeDecimal(0))
                CommandIPP.Parameters.AddWithValue("TotalEmployersNI", DataUtilities.GetSafeDecimal(0))
                CommandIPP.Parameters.AddWithValue("TotalEmployeesNI", DataUtilities.GetSafeDecimal(0))
                CommandIPP.Parameters.AddWithValue("TotalStudentLoan", DataUtilities.GetSafeDecimal(0))
                ' The header period is the tax year base with no period part: the row's TaxYear
                ' 2016 builds the text "2015000" for GetSafeLong.
                CommandIPP.Parameters.AddWithValue("Period", DataUtilities.GetSafeLong((DataUtilities.GetSafeInt(.Item("TaxYear")) - 1).ToString("0000") & "000"))
                CommandIPP.Parameters.AddWithValue("IsFinal", False)
                CommandIPP.Parameters.AddWithValue("EmployeeCode", DataUtilities.GetSafeString(.Item("EmpId")))
                ' Forename and surname are joined with a single space, so a missing forename
                ' leaves the name starting with a space.
                CommandIPP.Parameters.AddWithValue("EmployeeName", DataUtilities.GetSafeString(.Item("Forename")) & " " & DataUtilities.GetSafeString(.Item("Surname")))
                CommandIPP.Parameters.AddWithValue("EmpAllowValueSent", DataUtilities.GetSafeLong(0))

            End With

            Try
                'Create IPP records
                CommandIPP.ExecuteNonQuery()
            Catch cex As ExceptionHandler.ConversionException
                ExceptionLogger.LogException(cex)
            Catch sqlEx As OleDbException
                Throw New ExceptionHandler.ConversionException(sqlEx.ToString, sqlEx, CommandIPP.Connection.ConnectionString, CommandIPP.Connection.State.ToString, CommandIPP.CommandText, "Brarozo.App.Conversion.Business.SimpleTypes: ConvertRTI_EYUdata()")
            Catch ex As Exception
                Throw New ExceptionHandler.ConversionException(ex.ToString, ex, CommandIPP.Connection.ConnectionString, CommandIPP.Connection.State.ToString, CommandIPP.CommandText, "Brarozo.App.Conversion.Business.SimpleTypes: ConvertRTI_EYUdata()")
            End Try
        Next

        'all done
        result = True

        Return result
    End Function

    ''' <summary>
    ''' Returns the newest year found in STAT across the four period-end year columns, ignoring
    ''' zeros. Any failure, including a failed PM open, returns 0. The RTI methods treat 0 as "do
    ''' not filter by year".
    ''' </summary>
    Private Function GetCurrentPMTaxYear() As Integer
        Dim result As Integer

        Dim CommandPM As New OleDb.OleDbCommand
        Dim PMStatDataAdapter As New OleDb.OleDbDataAdapter
        Dim yearEndW As Integer

        yearEndW = 0

        Try
            Dim PMstatData As New DataTable

            CommandPM.Connection = OpenPMConnection()
            CommandPM.CommandText = "SELECT [PEndYearEndW], [PEndYearEnd2], [PendYearEnd4], [PEndYearEndM] FROM STAT"

            PMStatDataAdapter.SelectCommand = CommandPM
            PMStatDataAdapter.Fill(PMstatData)

            'Wade through result collection and grab highest value
            For Each statRow As DataRow In PMstatData.Rows
                ' The first column is taken whenever it is non-zero. The other three replace it
                ' only when they are non-zero and larger. Worked example: values 2016, 0, 2015 and
                ' 2017 give 2017.
                If (DataUtilities.GetSafeInt(statRow.Item("PEndYearEndW"))) <> 0 Then yearEndW = DataUtilities.GetSafeInt(statRow.Item("PEndYearEndW"))
                If (Not DataUtilities.GetSafeInt(statRow.Item("PEndYearEnd2")) = 0) And yearEndW < DataUtilities.GetSafeInt(statRow.Item("PEndYearEnd2")) Then yearEndW = DataUtilities.GetSafeInt(statRow.Item("PEndYearEnd2"))
                If (Not DataUtilities.GetSafeInt(statRow.Item("PEndYearEnd4")) = 0) And yearEndW < DataUtilities.GetSafeInt(statRow.Item("PEndYearEnd4")) Then yearEndW = DataUtilities.GetSafeInt(statRow.Item("PEndYearEnd4"))
                If (Not DataUtilities.GetSafeInt(statRow.Item("PEndYearEndM")) = 0) And yearEndW < DataUtilities.GetSafeInt(statRow.Item("PEndYearEndM")) Then yearEndW = DataUtilities.GetSafeInt(statRow.Item("PEndYearEndM"))
            Next

            PMstatData = Nothing
        Catch ex As Exception
            ' A failure here is not logged. It only shows as the missing year filter in the RTI
            ' queries.
            result = 0
            Return result
        End Try

        Return yearEndW
    End Function

#End Region

End Class
