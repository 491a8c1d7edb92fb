Imports System
Imports System.Text
Imports System.Data.OleDb

Imports Brarozo.App.Conversion.ExceptionHandler
Imports Brarozo.App.Conversion.DAL
Imports Brarozo.App.Conversion.Common

Partial Public Class ComplexTypes
    Implements IFlow

#Region "Private Members"

#End Region

#Region "Public Methods"

#Region "Pension Funds Details"

    ''' <summary>
    ''' Copies NEST groups and then NEST sources in two identical passes. Each pass fetches with
    ''' a named query, reshapes each row into ID, Description and Archived, and sends every row
    ''' under its own write requirement. A row error is logged and the loop goes on, while an
    ''' error outside the row loops ends the method with False, so a failure there in the groups
    ''' pass means the sources pass never runs.
    ''' </summary>
    Private Function WriteNestDetails() As Boolean

        ' Reassigned to a fresh table for each pass. The previous one has already been copied
        ' into the DAL input by then.
        Dim nestTable As DataTable
        Dim nestRows As DataRow
        ' Starts True and is set False by any logged row error. The fetch result is also
        ' assigned straight to it in each pass, so the groups pass's result is kept in
        ' groupsSuccess before the sources fetch.
        Dim success As Boolean = True
        Dim groupsSuccess As Boolean

        'Nest Groups
        Try
            ' Rows are loaded by position from a three-element array, so index 0 goes to ID, 1
            ' to Description and 2 to Archived. Keep the column order and the array indexes in
            ' step.
            nestTable = New DataTable()
            With nestTable
                'Setup columns
                .Columns.Add("ID", GetType(Integer))
                .Columns.Add("Description", GetType(String))
                .Columns.Add("Archived", GetType(Boolean))
            End With

            'Prepare the inputs
            m_DALService.InputData.CriteriaValues.Clear()

            ' Criteria were cleared just above, so no filter left over from an earlier query
            ' in this class carries into this one.
            success = GetPMEntities("GetNestGroups", Nothing)

            If success = True Then
                'Create the DataTable that will contain the data to be returned
                With m_DALService
                    ' If no rows come back, nestTable keeps its columns but stays empty, and
                    ' the write loop below runs zero times.
                    If .OutputData.DataTable.Rows.Count > 0 Then

                        'Fill the data table
                        m_CompTable = .OutputData.DataTable.Copy()

                        For Each nestRows In m_CompTable.Rows
                            ' Three slots, indices 0 to 2, one for each column of nestTable.
                            Dim sRowValues(2) As Object

                            ' Each source row has its own Try, so one bad row is logged and
                            ' skipped while the rest still load. LoadDataRow with True adds
                            ' the row and accepts it, because the table has no primary key to
                            ' match against.
                            Try
                                With nestRows
                                    ' The legacy Number becomes the ID. GetSafeInt and
                                    ' GetSafeString are used so null values in the source row
                                    ' do not reach the typed columns directly.
                                    sRowValues(0) = DataUtilities.GetSafeInt(.Item("Number"))
                                    sRowValues(1) = DataUtilities.GetSafeString(.Item("Description"))
                                    ' Every copied group is written as not archived, whatever
                                    ' the source row holds.
                                    sRowValues(2) = False
                                    'Load the row into the table
                                    nestTable.LoadDataRow(sRowValues, True)
                                End With

                            Catch ex As Exception
                                ExceptionLogger.LogException(ex)
                                success = False

                            End Try
                        Next nestRows
                    End If
                End With
            End If

            'Process entities from PM accross to Brarozo.
            With m_DALService.InputData
                ' InputData.DataTable is replaced by a copy of the reshaped table. CurrentRow
                ' below therefore points at rows owned by the DAL's input table, not at
                ' nestTable.
                .DataTable = New DataTable()
                .DataTable = nestTable.Copy()
                ' The requirement string selects which write ProcessData performs. It and
                ' Company must be set before the loop, because every ProcessData call reads
                ' them together with CurrentRow.
                .DataRequirement = "WRITENESTGROUPS"
                .Company = m_Company
                For Each nestRows In .DataTable.Rows
                    Try
                        ' CurrentRow must be set before each ProcessData call. Each row is
                        ' written on its own, and a failure is logged without stopping the
                        ' remaining rows.
                        m_DALService.CurrentRow = nestRows
                        m_DALService.ProcessData()

                    Catch ex As Exception
                        ExceptionLogger.LogException(ex)
                        success = False

                    End Try
                Next nestRows
            End With

        Catch ex As Exception
            ' Errors outside the row loops, such as table setup or the fetch call throwing,
            ' end the whole method here with False, so the sources pass is skipped.
            ExceptionLogger.LogException(ex)
            success = False
            Return success
        End Try


        'Nest Sources
        Try
            nestTable = New DataTable()

            With nestTable
                'Setup columns
                .Columns.Add("ID", GetType(Integer))
                .Columns.Add("Description", GetType(String))
                .Columns.Add("Archived", GetType(Boolean))

            End With

            'Prepare the inputs
            m_DALService.InputData.CriteriaValues.Clear()

            ' Same fetch-and-reshape pattern as the groups pass, this time using the sources
            ' query.
            groupsSuccess = success
            success = GetPMEntities("GetNestSources", Nothing)

            If success = True Then
                'Create the DataTable that will contain the data to be returned
                With m_DALService
                    If .OutputData.DataTable.Rows.Count > 0 Then

                        'Fill the data table
                        m_CompTable = .OutputData.DataTable.Copy()

                        For Each nestRows In m_CompTable.Rows
                            Dim sRowValues(2) As Object

                            Try
                                With nestRows
                                    sRowValues(0) = DataUtilities.GetSafeInt(.Item("Number"))
                                    sRowValues(1) = DataUtilities.GetSafeString(.Item("Description"))
                                    sRowValues(2) = False
                                    'Load the row into the table
                                    nestTable.LoadDataRow(sRowValues, True)
                                End With

                            Catch ex As Exception
                                ExceptionLogger.LogException(ex)
                                success = False

                            End Try
                        Next nestRows
                    End If
                End With
            End If

            'Process entities from PM accross to Brarozo.
            With m_DALService.InputData
                .DataTable = New DataTable()
                .DataTable = nestTable.Copy()
                ' Sources use their own write requirement, even though the row shape is
                ' identical to groups.
                .DataRequirement = "WRITENESTSOURCES"
                .Company = m_Company
                For Each nestRows In .DataTable.Rows
                    Try
                        ' As with groups, one ProcessData call per row, with CurrentRow
                        ' pointing into the DAL's copied input table.
                        m_DALService.CurrentRow = nestRows
                        m_DALService.ProcessData()

                    Catch ex As Exception
                        ExceptionLogger.LogException(ex)
                        success = False

                    End Try
                Next nestRows
            End With

        Catch ex As Exception
            ' As in the groups pass, any error outside the row loops returns False at once.
            ExceptionLogger.LogException(ex)
            success = False
            Return success
        End Try

        Return success And groupsSuccess

    End Function

    'The following code will select the Pension Funds for the Company
    'and write them across to Brarozo.
    Private Function WritePensionFundDetails() As Boolean

        ' Reads every pension fund for the company and maps each into a 37-column row,
        ' translating codes and decrypting the stored password when flagged. Each row is then
        ' written with WRITEPENSIONFUNDS, and any mapping or write error is logged and turns
        ' the result False.
        Dim pfTable As DataTable
        Dim pfRow As DataRow
        ' Raw OutputFile code from the fund row, translated below into the value written to
        ' ProviderID.
        Dim outputType As Integer
        ' Raw includedEmployees code from the fund row, shifted down by one into
        ' FundIncludeType.
        Dim includedEmployees As Integer
        ' Reset to 0 at the top of every fund row, so a fund with no positive
        ' included-employees code gets 0 rather than the previous fund's value.
        Dim fundIncludeType As Integer
        'TFS 16332 - NEST Pensions Summary file, automatic enrolment category should be populated  from pension fund screen, when creating a new pension fund
        Dim intProviderID As Integer
        Dim success As Boolean = True
        'TFS ID 12647 – Pms Pass word needs to be decrypted before we move to Brarozo '
        Dim PMSPasword As String

        Try
            pfTable = New DataTable()
            ' The 37 columns are filled by position from sRowValues(0) to sRowValues(36).
            ' Adding or moving a column means changing the matching array index as well.
            With pfTable
                'Setup columns
                .Columns.Add("FundNo", GetType(Integer))                    ' INT,
                .Columns.Add("Name", GetType(String))                       ' nvarchar(50),
                .Columns.Add("Address1", GetType(String))                   ' nvarchar(50), 
                .Columns.Add("Address2", GetType(String))                   ' nvarchar(50), 
                .Columns.Add("Address3", GetType(String))                   ' nvarchar(50), 
                .Columns.Add("Address4", GetType(String))                   ' nvarchar(50), 
                .Columns.Add("Postcode", GetType(String))                   ' nvarchar(50), 
                .Columns.Add("ProviderID", GetType(Integer))                ' int ,
                .Columns.Add("Telephone", GetType(String))                  ' nvarchar(50),
                .Columns.Add("Contact", GetType(String))                    ' nvarchar(50),
                .Columns.Add("SchemeRef", GetType(String))                  ' nvarchar(50),
                .Columns.Add("BankName", GetType(String))                   ' nvarchar(50),
                .Columns.Add("BankAddress1", GetType(String))               ' nvarchar(50),
                .Columns.Add("BankAddress2", GetType(String))               ' nvarchar(50),
                .Columns.Add("BankAddress3", GetType(String))               ' nvarchar(50),
                .Columns.Add("BankAddress4", GetType(String))               ' nvarchar(50),
                .Columns.Add("BankPostcode", GetType(String))               ' nvarchar(50),
                .Columns.Add("BankSortCode", GetType(String))               ' nvarchar(50),
                .Columns.Add("BankAccountNo", GetType(String))              ' nvarchar(50),
                .Columns.Add("BankAccountName", GetType(String))            ' nvarchar(50),
                .Columns.Add("BankRef1", GetType(String))                   ' nvarchar(50),
                .Columns.Add("BankRef2", GetType(String))                    ' nvarchar(50),
                .Columns.Add("FundIncludeType", GetType(Integer))           '
                .Columns.Add("FundUniqueID", GetType(String))               ' nvarchar(50), binary
                .Columns.Add("PFEmail", GetType(String))                ' Email, processManager14
                .Columns.Add("PFWebsite", GetType(String))              ' Website, processManager14
                .Columns.Add("PFEmployeePortal", GetType(String))       ' EmployeePortal, processManager14
                .Columns.Add("PFQualifyingScheme", GetType(Boolean))    ' QualifyingScheme, processManager14
                .Columns.Add("PFSchemeType", GetType(Integer))          ' SchemeType, processManager14
                .Columns.Add("PFCombineContributions", GetType(Boolean))             ' AddEEsToERs, processManager14
                .Columns.Add("PFIgnoreReduced", GetType(Boolean))       ' Ignore Reduced Contributions, processManager14
                .Columns.Add("OnlineUserName", GetType(String))         ' PensionFundUsername, processManager14
                .Columns.Add("OnlinePassword", GetType(String))         ' PensionFundPassword, processManager14
                .Columns.Add("NestEmpRefNum", GetType(String))          ' WPRNestEmpRef, processManager14
                .Columns.Add("DefaultCategory", GetType(String))        ' OutputCategory, processManager14
                .Columns.Add("DefaultPayGroup", GetType(String))        ' PayGroup, processManager14
                .Columns.Add("DefaultWorkerGroupID", GetType(String))   ' WorkerGroup, processManager14

            End With

            'Prepare the inputs
            m_DALService.InputData.CriteriaValues.Clear()

            ' The fund query runs with no criteria. If the fetch fails or returns no rows, the
            ' write loop sends nothing.
            success = GetPMEntities("GetCompanyPensionFunds", Nothing)

            If success = True Then
                'Create the DataTable that will contain the data to be returned
                With m_DALService
                    If .OutputData.DataTable.Rows.Count > 0 Then

                        'Fill the data table
                        m_CompTable = .OutputData.DataTable.Copy()

                        For Each pfRow In m_CompTable.Rows
                            fundIncludeType = 0
                            ' OutputFile and includedEmployees are read before the row's own
                            ' Try block. An error here is therefore caught only by the outer
                            ' handler, which ends the method.
                            outputType = DataUtilities.GetSafeInt(pfRow("OutputFile"))
                            'TFS 16332 - NEST Pensions Summary file, automatic enrolment category should be populated  from pension fund screen, when creating a new pension fund
                            includedEmployees = DataUtilities.GetSafeInt(pfRow("includedEmployees"))

                            ' Maps the legacy output file code to the value written at index
                            ' 7. For example, 1 gives 3, 3 gives 1, 4 gives 2, 5 gives 4 and 6
                            ' gives 5, while 7 and 8 keep their value; 2, 0 or any unlisted
                            ' code falls to 0.
                            Select Case outputType
                                Case 1
                                    intProviderID = 3
                                Case 3
                                    intProviderID = 1
                                Case 4
                                    intProviderID = 2
                                Case 5
                                    intProviderID = 4
                                Case 6
                                    intProviderID = 5
                                Case 7
                                    intProviderID = 7
                                Case 8
                                    intProviderID = 8
                                Case Else
                                    intProviderID = 0
                            End Select

                            'TFS 16332 - NEST Pensions Summary file, automatic enrolment category should be populated  from pension fund screen, when creating a new pension fund
                            If includedEmployees > 0 Then
                                ' Zero or negative codes leave fundIncludeType at 0. Otherwise
                                ' it is one less than the source value, so includedEmployees 3
                                ' becomes FundIncludeType 2.
                                fundIncludeType = includedEmployees - 1
                            End If

                            ' The stored password goes through Encryption.Decrypt only when
                            ' PasswordEncrypted is true; otherwise it is copied as read. This
                            ' also runs outside the row's Try, so a decrypt error ends the
                            ' method through the outer handler.
                            PMSPasword = DataUtilities.GetSafeString(pfRow.Item("PensionFundPassword"))
                            If DataUtilities.GetSafeBoolean(pfRow.Item("PasswordEncrypted")) = True Then
                                PMSPasword = Encryption.Decrypt(PMSPasword)
                            End If
                            Try
                                ' 37 slots, indices 0 to 36, matching the columns of pfTable
                                ' one for one.
                                Dim sRowValues(36) As Object
                                With pfRow
                                    sRowValues(0) = DataUtilities.GetSafeInt(.Item("FundNo"))                        ' INT,
                                    sRowValues(1) = DataUtilities.GetSafeString(.Item("FundName"))                  ' nvarchar(50),
                                    sRowValues(2) = DataUtilities.GetSafeString(.Item("Addr1"))                     ' nvarchar(50), 
                                    sRowValues(3) = DataUtilities.GetSafeString(.Item("Addr2"))                     ' nvarchar(50), 
                                    sRowValues(4) = DataUtilities.GetSafeString(.Item("Addr3"))                     ' nvarchar(50), 
                                    ' Address4 has no source field and is always sent empty.
                                    ' BankAddress4 at index 15 is handled the same way.
                                    sRowValues(5) = ""                                              ' nvarchar(50), 
                                    sRowValues(6) = DataUtilities.GetSafeString(.Item("Pcode"))                     ' nvarchar(50), 
                                    ' ProviderID takes the translated output file code, not a
                                    ' provider value read from the source row.
                                    sRowValues(7) = intProviderID                          ' int ,
                                    sRowValues(8) = DataUtilities.GetSafeString(.Item("Tel"))                       ' nvarchar(50),
                                    sRowValues(9) = DataUtilities.GetSafeString(.Item("Contact"))                   ' nvarchar(50),
                                    sRowValues(10) = DataUtilities.GetSafeString(.Item("SchemeRef"))                 ' nvarchar(50),
                                    sRowValues(11) = DataUtilities.GetSafeString(.Item("BkName"))                    ' nvarchar(50),
                                    sRowValues(12) = DataUtilities.GetSafeString(.Item("BkAddr1"))                   ' nvarchar(50),
                                    sRowValues(13) = DataUtilities.GetSafeString(.Item("BkAddr2"))                   ' nvarchar(50),
                                    sRowValues(14) = DataUtilities.GetSafeString(.Item("BkAddr3"))                   ' nvarchar(50),
                                    sRowValues(15) = ""                                              ' nvarchar(50),
                                    sRowValues(16) = DataUtilities.GetSafeString(.Item("BkPCode"))                   ' nvarchar(50),
                                    sRowValues(17) = DataUtilities.GetSafeString(.Item("BkSortCode"))               ' nvarchar(50),
                                    sRowValues(18) = DataUtilities.GetSafeString(.Item("BkAcNo"))                    ' nvarchar(50),
                                    sRowValues(19) = DataUtilities.GetSafeString(.Item("BkAcName"))                  ' nvarchar(50),
                                    sRowValues(20) = DataUtilities.GetSafeString(.Item("BKRef1"))                    ' nvarchar(50),
                                    sRowValues(21) = DataUtilities.GetSafeString(.Item("BKRef2"))                     ' nvarchar(50)
                                    ' FundIncludeType takes the value derived from
                                    ' includedEmployees above.
                                    sRowValues(22) = fundIncludeType                                  ' int
                                    sRowValues(23) = DataUtilities.GetSafeString(.Item("UniqueId"))                  ' nvarchar(50), binary
                                    sRowValues(24) = DataUtilities.GetSafeString(.Item("EmailAddress"))             ' Email, processManager14
                                    sRowValues(25) = DataUtilities.GetSafeString(.Item("Website"))                  ' Website, processManager14
                                    sRowValues(26) = DataUtilities.GetSafeString(.Item("EmployeePortal"))           ' EmployeePortal, processManager14
                                    ' QualifyingScheme, AddEEsToERs and IgnoreUnderpayment all
                                    ' go through GetSafeBoolean to fill their Boolean columns.
                                    sRowValues(27) = DataUtilities.GetSafeBoolean(.Item("QualifyingScheme"))        ' QualifyingScheme, processManager14
                                    sRowValues(28) = DataUtilities.GetSafeInt(.Item("SchemeType"))                  ' SchemeType, processManager14
                                    sRowValues(29) = DataUtilities.GetSafeBoolean(.Item("AddEEsToERs"))             ' AddEEsToERs, processManager14
                                    sRowValues(30) = DataUtilities.GetSafeBoolean(.Item("IgnoreUnderpayment"))      ' ignoreUnderpayment, processManager14
                                    sRowValues(31) = DataUtilities.GetSafeString(.Item("PensionFundUsername"))      ' PensionFundUsername, processManager14
                                    'TFS ID 12647 – Pms Pass word needs to be decrypted before we move to Brarozo '
                                    sRowValues(32) = PMSPasword                                                     ' PensionFundPassword, processManager14
                                    sRowValues(33) = DataUtilities.GetSafeString(.Item("WPRNestEmpRef"))            ' WPRNestEmpRef, processManager14
                                    sRowValues(34) = DataUtilities.GetSafeString(.Item("OutputCategory"))           ' OutputCategory, processManager14
                                    sRowValues(35) = DataUtilities.GetSafeString(.Item("PayGroup"))                 ' PayGroup, processManager14
                                    sRowValues(36) = DataUtilities.GetSafeString(.Item("WorkerGroup"))              ' WorkerGroup, processManager14

                                    'Load the row into the table
                                    pfTable.LoadDataRow(sRowValues, True)
                                End With

                            Catch ex As Exception
                                ExceptionLogger.LogException(ex)
                                success = False

                            End Try
                        Next pfRow
                    End If
                End With
            End If

            'Process entities from PM accross to Brarozo.
            With m_DALService.InputData
                .DataTable = New DataTable()
                .DataTable = pfTable.Copy()
                ' Same write pattern as the NEST passes: copy into InputData, set the
                ' requirement and company, then one ProcessData call per row.
                .DataRequirement = "WRITEPENSIONFUNDS"
                .Company = m_Company
                For Each pfRow In .DataTable.Rows
                    Try
                        m_DALService.CurrentRow = pfRow
                        m_DALService.ProcessData()

                    Catch ex As Exception
                        ExceptionLogger.LogException(ex)
                        success = False

                    End Try
                Next pfRow
            End With

        Catch ex As Exception
            ' Any error outside the per-row handlers, including password decryption, returns
            ' False immediately.
            ExceptionLogger.LogException(ex)
            success = False
            Return success
        End Try

        ' True only when the fetch succeeded and every fund row was both mapped and written
        ' without a logged error.
        Return success

    End Function

#End Region


#Region "AE Audit Details - Moved from PensionInformationComponent"

    ''' <summary>
    ''' Opens a new Jet OLE DB connection to the file at m_PMDBLocation and returns it already
    ''' open. The caller owns the connection and releases it with closePMConnection. Any failure
    ''' to open is rethrown as a ConversionException carrying the data source, connection state
    ''' and original exception text.
    ''' </summary>
    Public Function OpenPMConnection() As OleDbConnection

        Dim o_oleConn As New OleDbConnection()
        'Return the required field
        If o_oleConn.State = ConnectionState.Open Then
            o_oleConn.Close()
        End If

        ' m_PMDBLocation is concatenated as it stands, so the path must not contain a
        ' semicolon or it will split the connection string.
        o_oleConn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + m_PMDBLocation + ";Jet OLEDB:Database Password=<database-password>;"

        Try
            o_oleConn.Open()
        Catch oleEx As OleDbException
            ' OleDbException and any other exception are wrapped the same way. Marker tags in
            ' the message separate connection, state, code area and exception in the log.
            Throw New ConversionException("<Conn:>" & o_oleConn.DataSource & "<ConnState:>" & o_oleConn.State & "<CodeArea:>Brarozo.App.Conversion.Business.SimpleTypes: OpenPMConnection()<Exeception:>" & oleEx.ToString())
        Catch ex As Exception
            Throw New ConversionException("<Conn:>" & o_oleConn.DataSource & "<ConnState:>" & o_oleConn.State & "<CodeArea:>Brarozo.App.Conversion.Business.SimpleTypes: OpenPMConnection()<Exeception:>" & ex.ToString())
        End Try

        Return o_oleConn

    End Function

    ''' <summary>
    ''' Closes the connection only when it is not already closed, so calling it twice does no
    ''' harm. Setting con to Nothing clears only this ByVal parameter; the caller's variable
    ''' still refers to the closed connection.
    ''' </summary>
    Public Sub closePMConnection(ByVal con As OleDbConnection)
        If con.State <> ConnectionState.Closed Then
            con.Close()
            con = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Reads one column of EMP3 for a single employee through the given command, whose
    ''' connection the caller must already have opened. The scalar result is converted to an
    ''' integer.
    ''' </summary>
    Private Function GetFieldValueFromTable(ByVal cmd As OleDbCommand, _
                                                        ByVal fieldName As String, _
                                                        ByVal tableName As String, _
                                                        ByVal empNo As Integer) As Object

        Dim query As StringBuilder = New StringBuilder()

        ' Closing brackets in the field name are doubled so the name stays inside one
        ' bracketed identifier; for example, a]b becomes [a]]b].
        query.Append("SELECT [" & Replace(fieldName, "]", "]]") & "] ")

        query.Append("FROM EMP3 ")

        ' empNo is an Integer, so only digits and a possible minus sign are appended to the
        ' WHERE clause.
        query.Append("WHERE [EmpNo] = " & empNo)

        cmd.CommandText = query.ToString()

        ' ExecuteScalar returns the first column of the first row. GetSafeInt converts it,
        ' with -1 passed as the fallback value.
        Return DataUtilities.GetSafeInt(cmd.ExecuteScalar(), -1)

    End Function

    ''' <summary>
    ''' Builds the same query as GetFieldValueFromTable, but converts the value with
    ''' GetSafeDateTime and passes Date.MinValue as the fallback.
    ''' </summary>
    Private Function GetDateFieldValueFromTable(ByVal cmd As OleDbCommand, _
                                                        ByVal fieldName As String, _
                                                        ByVal tableName As String, _
                                                        ByVal empNo As Integer) As Object

        Dim query As StringBuilder = New StringBuilder()

        query.Append("SELECT [" & Replace(fieldName, "]", "]]") & "] ")

        query.Append("FROM EMP3 ")

        query.Append("WHERE [EmpNo] = " & empNo)

        cmd.CommandText = query.ToString()

        Return DataUtilities.GetSafeDateTime(cmd.ExecuteScalar(), Date.MinValue)

    End Function

#Region "AE Audit Details"

    ''' <summary>
    ''' Builds one auto-enrolment audit row for each employee in EmployeesTable and writes each
    ''' one under WriteEmployeeAEInfo. Building rows has no per-employee handler, so any error
    ''' there ends the method with False before anything is written. Write errors, by contrast,
    ''' are logged row by row.
    ''' </summary>
    Private Function WriteAEAuditDetails() As Boolean

        Dim aeAuditTable As DataTable
        Dim aeRow As DataRow
        Dim success As Boolean = True
        Dim employeeNo As Integer = 0
        Dim EmployeeId As Integer = 0
        ' Keeps its starting value of 0 throughout, so PayrunPeriodNo is 0 on every row.
        ' relevantPayrunId does the same for AutoEnrolPeriod.
        Dim pensionFundId As Integer = 0
        Dim relevantPayrunId As Integer = 0
        ' Declared outside the loop, like Category, Workergroup and PayGroup. Each employee's
        ' row takes whatever values these variables hold after GetPensionFileOutputs runs for
        ' that employee.
        Dim ContribCeasedDate As DateTime
        Dim Category As String = ""
        Dim Workergroup As String = ""
        Dim PayGroup As String = ""

        Dim sqlCommand As New OleDbCommand()
        Dim splitAuditValues As New StringBuilder()

        Try

            'Setup passed selected data columns

            aeAuditTable = New DataTable()
            ' Seven columns, filled by position from sRowValues(0) to sRowValues(6).
            With aeAuditTable
                .Columns.Add("EmployeeNo", GetType(Integer))
                .Columns.Add("PayrunPeriodNo", GetType(Integer))
                .Columns.Add("AutoEnrolPeriod", GetType(Integer))
                .Columns.Add("Category", GetType(String))
                .Columns.Add("WorkergroupId", GetType(String))
                .Columns.Add("PayGroup", GetType(String))
                .Columns.Add("ContribCeasedDate", GetType(DateTime))

            End With

            'Prepare the inputs
            m_DALService.InputData.CriteriaValues.Clear()

            'Create the DataTable that will contain the data to be returned
            With m_DALService
                'Open the connection to PM 
                sqlCommand.Connection = OpenPMConnection()

                ' Each entry's value is the employee's legacy DataRow. Its EmpNo drives both
                ' the pension output lookup and the new employee id.
                For Each pmEmployeeEntry As DictionaryEntry In EmployeesTable
                    employeeNo = CType(pmEmployeeEntry.Value, DataRow)("EmpNo")

                    GetPensionFileOutputs(employeeNo, Category, Workergroup, PayGroup, ContribCeasedDate)

                    'Recreate the rows to be passed
                    EmployeeId = GetEmployeeNo(CType(pmEmployeeEntry.Value, DataRow)("EmpNo"))

                    ' Index 0 holds the id returned by GetEmployeeNo, not the legacy number,
                    ' even though the column is named EmployeeNo.
                    Dim sRowValues(6) As Object
                    sRowValues(0) = DataUtilities.GetSafeInt(EmployeeId)
                    ' The two integers are passed as strings. The Integer columns convert them
                    ' on load, so the text 0 becomes 0 in PayrunPeriodNo and AutoEnrolPeriod.
                    sRowValues(1) = DataUtilities.GetSafeString(pensionFundId)
                    sRowValues(2) = DataUtilities.GetSafeString(relevantPayrunId)
                    sRowValues(3) = DataUtilities.GetSafeString(Category)
                    sRowValues(4) = DataUtilities.GetSafeString(Workergroup)
                    sRowValues(5) = DataUtilities.GetSafeString(PayGroup)
                    sRowValues(6) = DataUtilities.GetSafeDateTime(ContribCeasedDate)

                    'Load the row into the table
                    aeAuditTable.LoadDataRow(sRowValues, True)
                Next

                'Close the connection we created to PM for the pension field
                closePMConnection(sqlCommand.Connection)

            End With

            'Process entities from PM accross to Brarozo.
            With m_DALService.InputData
                ' Same write pattern as the fund and NEST methods, here under the
                ' WriteEmployeeAEInfo requirement.
                .DataTable = New DataTable()
                .DataTable = aeAuditTable.Copy()
                .DataRequirement = "WriteEmployeeAEInfo"
                .Company = m_Company
                For Each aeRow In .DataTable.Rows
                    Try
                        m_DALService.CurrentRow = aeRow
                        m_DALService.ProcessData()

                    Catch ex As Exception
                        ExceptionLogger.LogException(ex)
                        success = False

                    End Try
                Next aeRow
            End With

        Catch ex As Exception
            ' Failures while building rows, including opening the legacy connection, end up
            ' here and return False before any audit row is written.
            ExceptionLogger.LogException(ex)
            success = False
            Return success
        Finally
            ' The legacy connection is closed here too when building the rows failed.
            If sqlCommand.Connection IsNot Nothing Then closePMConnection(sqlCommand.Connection)
        End Try

        Return success

    End Function

#End Region
#End Region

#End Region

End Class
