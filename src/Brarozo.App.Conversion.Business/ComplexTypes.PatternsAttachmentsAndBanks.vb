Imports Brarozo.App.Conversion.ExceptionHandler

Partial Public Class ComplexTypes
    Implements IFlow


#Region "Global Members"

#End Region

#Region "Qualifying Pattern"
    ''' <summary>
    ''' Loads the qualifying patterns from the old system and indexes each row by its ID in
    ''' QualifyingPatternTable. It returns False if the query fails or if any row cannot be added. A
    ''' failing row is logged and skipped, and the loop carries on with the rest.
    ''' </summary>
    Private Function WriteQualifyingPattern() As Boolean
        Dim blnPass As Boolean = True
        Try
            ' GetPMEntities runs the named query and reports success. Its rows are then read from
            ' m_DALService.OutputData.DataTable, so they must be copied before the next query
            ' replaces them.
            blnPass = GetPMEntities("GetQualifyingPatterns", Nothing)
            If blnPass Then
                With m_DALService
                    If .OutputData.DataTable.Rows.Count > 0 Then
                        ' The rows added to the lookup below belong to this copy, so they stay
                        ' valid after later queries reuse OutputData.
                        m_QualifyingPatternTable = .OutputData.DataTable.Copy
                        For Each patternrow As DataRow In m_QualifyingPatternTable.Rows
                            Try
                                ' A row whose ID is already in the lookup goes to this inner
                                ' catch, which logs it and marks the whole step as failed.
                                Me.QualifyingPatternTable.Add(patternrow("ID").ToString, patternrow)
                            Catch ex As Exception
                                ExceptionLogger.LogException(ex)
                                blnPass = False
                            End Try
                        Next
                    End If
                End With
            End If
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
            blnPass = False
        End Try
        Return blnPass
    End Function
#End Region

#Region "Attachments"
    ''' <summary>
    ''' Builds per-employee lookups from the attachment rows, using keys of the form EmpID-Type for
    ''' types 1 and 12 and the bare EmpID for type 1. Where a key is already present, the new row's
    ''' amounts are added into the row already stored. Unlike the qualifying patterns, the first row
    ''' that throws stops the loop and returns False.
    ''' </summary>
    Private Function WriteAttachments() As Boolean
        Dim blnPass As Boolean = True
        Try
            blnPass = GetPMEntities("GetAttachments", Nothing)
            If blnPass Then
                With m_DALService
                    If .OutputData.DataTable.Rows.Count > 0 Then
                        m_AttachmentsTable = .OutputData.DataTable.Copy
                        For Each attachmentRow As DataRow In m_AttachmentsTable.Rows
                            Try
                                ' The key is the EmpID plus the Type, e.g. 1-1  (EmpID 1, Type 1)
                                If attachmentRow.Item("Type").ToString = "1" Then 'S/Loan deduction method
                                    ' The existence check and the summing below both read
                                    ' StudentLoanTable under this suffixed key.
                                    If Not Me.StudentLoanTable.ContainsKey(attachmentRow("EmpID").ToString + "-1") Then
                                        Me.StudentLoanTable.Add(attachmentRow("EmpID").ToString + "-1", attachmentRow)
                                    Else
                                        Dim workingRow As DataRow = CType(Me.StudentLoanTable(attachmentRow("EmpID").ToString + "-1"), DataRow)
                                        ' The stored DataRow is a row of m_AttachmentsTable, so
                                        ' the amounts are summed in place. For example, stored
                                        ' values of 100 and 40 become 140. A DBNull amount fails
                                        ' the Decimal conversion and ends the step.
                                        workingRow.Item("AmtDedYTD") = CType(attachmentRow("AmtDedYTD"), Decimal) + CType(workingRow.Item("AmtDedYTD"), Decimal)
                                        workingRow.Item("RefundAmountTD") = CType(attachmentRow("RefundAmountTD"), Decimal) + CType(workingRow.Item("RefundAmountTD"), Decimal)
                                    End If
                                End If
                                If attachmentRow.Item("Type").ToString = "12" Then 'PiA
                                    If Not Me.StudentLoanTable.ContainsKey(attachmentRow("EmpID").ToString + "-12") Then
                                        Me.StudentLoanTable.Add(attachmentRow("EmpID").ToString + "-12", attachmentRow)
                                    Else
                                        Dim workingRow As DataRow = CType(Me.StudentLoanTable(attachmentRow("EmpID").ToString + "-12"), DataRow)
                                        workingRow.Item("AmtDedYTD") = CType(attachmentRow("AmtDedYTD"), Decimal) + CType(workingRow.Item("AmtDedYTD"), Decimal)
                                        workingRow.Item("RefundAmountTD") = CType(attachmentRow("RefundAmountTD"), Decimal) + CType(workingRow.Item("RefundAmountTD"), Decimal)
                                    End If
                                End If
                                ' Type 1 rows are indexed a second time under the bare EmpID. A
                                ' copy of the first row for an employee is stored, as the row itself
                                ' is summed under the "-1" key above, and each later one adds only
                                ' AmtDedYTD into it; RefundAmountTD is left as it was.
                                If attachmentRow.Item("Type").ToString = "1" Then 'S/Loan deduction method and PiA in test data
                                    If Not Me.AttachmentsTable.ContainsKey(attachmentRow("EmpID").ToString) Then
                                        Me.AttachmentsTable.Add(attachmentRow("EmpID").ToString, m_AttachmentsTable.Clone.LoadDataRow(attachmentRow.ItemArray, True))
                                    Else
                                        ' PiA in test data only
                                        Dim workingRow As DataRow = CType(Me.AttachmentsTable(attachmentRow("EmpID").ToString), DataRow)
                                        workingRow.Item("AmtDedYTD") = CType(attachmentRow("AmtDedYTD"), Decimal) + CType(workingRow.Item("AmtDedYTD"), Decimal)
                                    End If
                                End If
                            Catch ex As Exception
                                ExceptionLogger.LogException(ex)
                                blnPass = False
                                ' Returning from inside the loop leaves any later attachment rows
                                ' unprocessed.
                                Return blnPass
                            End Try
                        Next
                    End If
                End With
            End If
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
            blnPass = False
        End Try
        Return blnPass
    End Function
#End Region

#Region "Others"
    ''' <summary>
    ''' Maps a pay date to a zero-based tax month from 0 to 11, where each month ends on the 5th.
    ''' Boundaries run from 5 May to 5 Dec of m_TaxYear and from 5 Jan to 5 Mar of the following
    ''' year. The strings are parsed as dates using the current culture.
    ''' </summary>
    Private Function GetMonthEndMonthNumberUsingPayDate(ByVal payDate As Date) As Integer
        Dim monthNumber As Integer = 1
        ' Case Is branches are tested in order and the first match wins, so each one only needs an
        ' upper bound. A pay date on or before 5 May, including any date before the tax year,
        ' gives month 1. For example, 20 June passes the 5 May and 5 Jun bounds and stops at 5
        ' Jul, giving 3.
        Select Case payDate
            Case Is <= CType("05 May " & m_TaxYear.ToString, Date)
                monthNumber = 1
            Case Is <= CType("05 Jun " & m_TaxYear.ToString, Date)
                monthNumber = 2
            Case Is <= CType("05 Jul " & m_TaxYear.ToString, Date)
                monthNumber = 3
            Case Is <= CType("05 Aug " & m_TaxYear.ToString, Date)
                monthNumber = 4
            Case Is <= CType("05 Sep " & m_TaxYear.ToString, Date)
                monthNumber = 5
            Case Is <= CType("05 Oct " & m_TaxYear.ToString, Date)
                monthNumber = 6
            Case Is <= CType("05 Nov " & m_TaxYear.ToString, Date)
                monthNumber = 7
            Case Is <= CType("05 Dec " & m_TaxYear.ToString, Date)
                monthNumber = 8
            ' Boundaries from January onward use m_TaxYear + 1 because the tax year runs across
            ' the turn of the calendar year.
            Case Is <= CType("05 Jan " & CStr(m_TaxYear + 1), Date)
                monthNumber = 9
            Case Is <= CType("05 Feb " & CStr(m_TaxYear + 1), Date)
                monthNumber = 10
            Case Is <= CType("05 Mar " & CStr(m_TaxYear + 1), Date)
                monthNumber = 11
            Case Else
                monthNumber = 12
        End Select
        ' Converts from the 1-based month to a zero-based index, so the 20 June example returns 2
        ' and a date after 5 Mar returns 11.
        Return monthNumber - 1
    End Function

    ''' <summary>
    ''' Writes the old system's department names to the new system, one ProcessData call per name.
    ''' It then reads the company's SCON values, its name and its SER status into fields that
    ''' WriteBanks relies on. Any write failure returns False at once and skips the company read.
    ''' </summary>
    Private Function WriteOthers() As Boolean
        Dim blnPass As Boolean = True
        Dim departmentsArray As New ArrayList
        Try
            blnPass = GetPMEntities("GetDepartments", Nothing)
            ' Get the departments in use
            If blnPass Then
                With m_DALService
                    m_DepartmentTable = .OutputData.DataTable.Copy
                    Dim depRow As DataRow
                    Dim addedGeneralDepartment As Boolean = False
                    ' Walks the departments from last to first so that trailing UNUSED entries can
                    ' be dropped while earlier ones are kept.
                    For i As Integer = m_DepartmentTable.Rows.Count - 1 To 0 Step -1
                        depRow = m_DepartmentTable.Rows(i)
                        ' DeptNo 100 is always excluded. An UNUSED name is kept only once a
                        ' non-UNUSED name has been seen further down the list. For example, Sales,
                        ' UNUSED, Stores, UNUSED gives Stores, UNUSED and Sales in that order, and
                        ' 4 is dropped.
                        If CType(depRow("DeptNo"), Integer) <> 100 AndAlso (Not (depRow("DeptName").ToString.ToUpper = "UNUSED") Or addedGeneralDepartment) Then
                            departmentsArray.Add(depRow("DeptName").ToString)
                            addedGeneralDepartment = True
                        End If
                    Next
                    ' Restores the original order after the backward walk, so the example becomes
                    ' Sales, UNUSED, Stores, and the count is 3.
                    departmentsArray.Reverse()
                    m_DepartmentsCount = departmentsArray.Count
                End With

                Dim departmentTable As New DataTable
                With departmentTable
                    Try
                        .Columns.Add("DepartmentName", GetType(String))
                        .Rows.Clear()
                        For Each DepartmentName As String In departmentsArray
                            ' Passing True to LoadDataRow commits each row as it is added. The
                            ' table has no key, so duplicate names are all kept.
                            .LoadDataRow(New Object(0) {DepartmentName}, True)
                        Next
                    Catch ex As Exception
                        ExceptionLogger.LogException(ex)
                        blnPass = False
                        Return blnPass
                    End Try
                End With

                With m_DALService.InputData
                    .DataTable = New DataTable
                    .DataTable = departmentTable.Copy
                    ' Each row is written separately. ProcessData takes the row from CurrentRow
                    ' and the kind of write from DataRequirement.
                    .DataRequirement = "WRITEDEPARTMENTS"
                    .Company = m_Company
                    Dim departmentRow As DataRow
                    For Each departmentRow In .DataTable.Rows
                        Try
                            m_DALService.CurrentRow = departmentRow
                            m_DALService.ProcessData()
                        Catch ex As Exception
                            ExceptionLogger.LogException(ex)
                            blnPass = False
                            Return blnPass
                        End Try
                    Next
                End With

                ' Only the first row of the result is read. An empty result or a DBNull value in
                ' these columns throws from the index or from DirectCast, and the outer catch then
                ' returns False.
                blnPass = GetPMEntities("GetCompanyOthers", Nothing)
                If blnPass Then
                    With m_DALService
                        m_SCONCOMP = DirectCast(.OutputData.DataTable.Rows(0).Item("CoSCONCOMP"), String)
                        m_SCONCOSR = DirectCast(.OutputData.DataTable.Rows(0).Item("CoSCONCOSR"), String)
                        m_CompanyName = DirectCast(.OutputData.DataTable.Rows(0).Item("CoName"), String)
                        m_CompanySERStatus = DirectCast(.OutputData.DataTable.Rows(0).Item("CoSERStatus"), Boolean)
                    End With
                End If
            End If
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
            blnPass = False
        End Try
        Return blnPass
    End Function
#End Region

#Region "Employee Defaults"
    ''' <summary>
    ''' Builds one new-employee template for each old default row that has WorkingDays and sends
    ''' each template with WriteEmpDefaults. A failed query is logged, but the method goes on with
    ''' an empty list and still returns False. Failing rows are logged and skipped rather than
    ''' ending the loop.
    ''' </summary>
    Private Function WriteEmployeeDefaults() As Boolean
        Dim templateNo As Integer = 0
        Dim array As New ArrayList
        Dim blnPass As Boolean = True
        Try
            Dim row As DataRow
            With m_DALService
                ' Clears any criteria left over from earlier queries before the defaults are
                ' fetched.
                .InputData.CriteriaValues.Clear()

                blnPass = GetPMEntities("GetEmpDefaults", Nothing)
                If blnPass Then
                    m_EmpDefaults = .OutputData.DataTable.Copy
                    For Each row In m_EmpDefaults.Rows
                        array.Add(row)
                    Next
                End If
            End With
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
            blnPass = False
        End Try

        Dim empDefaultTable As DataTable
        Dim taxCode As String
        Try
            empDefaultTable = New DataTable
            With empDefaultTable
                .Columns.Add("TemplateNo", GetType(Integer))
                .Columns.Add("TemplateName", GetType(String))
                .Columns.Add("Title", GetType(String))
                .Columns.Add("Male", GetType(Boolean))
                .Columns.Add("DepartmentNo", GetType(Short))
                .Columns.Add("TaxCode", GetType(String))
                .Columns.Add("Week1", GetType(Boolean))
                .Columns.Add("NICode", GetType(String))
                .Columns.Add("Director", GetType(Boolean))
                .Columns.Add("PayPeriod", GetType(String))
                .Columns.Add("PayMethod", GetType(String))
                .Columns.Add("HolidayEntitlement", GetType(Decimal))
                .Columns.Add("Status", GetType(Integer))
                .Columns.Add("FieldsUsed", GetType(String))
                .Rows.Clear()
                Dim Sex As Boolean
                Dim payMethod As String
                For Each row As DataRow In array
                    ' Rows with a DBNull WorkingDays value are skipped, and they do not use up a
                    ' template number.
                    If Not IsDBNull(row("WorkingDays")) Then
                        Sex = CBool(IIf(row("Sex").ToString = "M", True, False))
                        ' Old tax codes D3 and D4 are written as F40 and F60, and every other code
                        ' is copied unchanged.
                        If row("TaxCode").ToString = "D3" Then
                            taxCode = "F40"
                        ElseIf row("TaxCode").ToString = "D4" Then
                            taxCode = "F60"
                        Else
                            taxCode = row("TaxCode").ToString
                        End If

                        ' The old PayMeth value is mapped to a code from 1 to 4 that goes into the
                        ' PayMethod column. G, B and A give 2, Q gives 3, X gives 4, and anything
                        ' else, including an empty value, gives 1.
                        Select Case row("PayMeth").ToString
                            Case "G", "B", "A"
                                payMethod = "2"
                            Case "Q"
                                payMethod = "3"
                            Case "X"
                                payMethod = "4"
                            Case Else
                                payMethod = "1"
                        End Select
                        ' Numbers the templates from 1 in the order they are written. It counts
                        ' only rows that pass the WorkingDays check.
                        templateNo += 1
                        Try
                            ' The values follow the column order above. CBool and CDec on text
                            ' throw for values they cannot parse, and such a row is logged and
                            ' left out. Passing False leaves each row in the Added state.
                            .LoadDataRow(New Object(13) {templateNo,
                                                    "Default",
                                                        row("Title").ToString,
                                                        Sex,
                                                        CInt(row("Deptno")),
                                                        taxCode,
                                                        CBool(row("Week1Basis").ToString),
                                                        row("NILett").ToString,
                                                        False,
                                                        row("PayFreq").ToString,
                                                        payMethod,
                                                        CDec(row("HolsAll").ToString),
                                                        1,
                                                        "*1**2**3**4**5**6**7**8**9**10**18*"}, False)
                        Catch ex As Exception
                            ExceptionLogger.LogException(ex)
                            blnPass = False
                        End Try
                    End If
                Next
            End With

            ' The copy sent for writing holds only the rows that loaded successfully.
            With m_DALService.InputData
                .DataTable = New DataTable
                .DataTable = empDefaultTable.Copy
                .DataRequirement = "WriteEmpDefaults"
                .Company = m_Company
                Dim empDefaultRow As DataRow
                For Each empDefaultRow In .DataTable.Rows
                    Try
                        m_DALService.CurrentRow = empDefaultRow
                        m_DALService.ProcessData()
                    Catch ex As Exception
                        ExceptionLogger.LogException(ex)
                        blnPass = False
                    End Try
                Next
            End With
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
            blnPass = False
        End Try
        Return blnPass
    End Function
#End Region

#Region "NI Gross Table"
    ''' <summary>
    ''' Fetches the P11N detail rows and keeps a copy in m_NIGrossTable, which nothing in this file
    ''' writes anywhere. It returns False if the query or the copy fails.
    ''' </summary>
    Private Function GetNIGross() As Boolean
        Dim blnPass As Boolean = True
        Try
            blnPass = GetPMEntities("GetP11NDetails", Nothing)
            If blnPass Then
                m_NIGrossTable = m_DALService.OutputData.DataTable.Copy()
            End If
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
            blnPass = False
        End Try
        Return blnPass
    End Function
#End Region

#Region "Banks"
    ''' <summary>
    ''' Writes bank branches and then the company's own accounts. The company's banks are indexed by
    ''' sort code, and the first pass builds a table of branches keyed by sort code from company and
    ''' employee banks. The second pass builds the account rows, which carry m_CompanyName, so
    ''' WriteOthers must have run first. Any failing row returns False at once.
    ''' </summary>
    Private Function WriteBanks() As Boolean
        Dim blnPass As Boolean = True
        Try
            blnPass = GetPMEntities("GETCOMPANYBANKS", Nothing)
            If blnPass Then
                With m_DALService
                    m_CompanyDetailsTable = .OutputData.DataTable.Copy
                    For Each row As DataRow In m_CompanyDetailsTable.Rows
                        ' Banks with a blank sort code are skipped and never reach either output
                        ' table.
                        If row("CoBankCode").ToString.Trim <> "" Then
                            Me.CompanyBankTable.Add(row("CoBankCode").ToString, row)
                        End If
                    Next
                End With
                ' BANK TABLE
                Dim bankNamesTable As DataTable
                bankNamesTable = New DataTable
                With bankNamesTable
                    .Columns.Add("Branch", GetType(String))
                    Dim primaryKeys(1) As DataColumn
                    Dim col As New DataColumn
                    col.DataType = System.Type.GetType("System.String")
                    col.ColumnName = "SortCode"
                    .Columns.Add(col)
                    primaryKeys(0) = col
                    ' SortCode is the primary key, which makes Rows.Contains and LoadDataRow match
                    ' rows by sort code.
                    .PrimaryKey = primaryKeys
                    .Columns.Add("Name", GetType(String))
                    .Rows.Clear()
                    Dim bankAddress As String
                    Dim CompanybankEntry As DictionaryEntry
                    Dim EmployeebankEntry As DictionaryEntry
                    Try
                        bankAddress = ""
                        For Each CompanybankEntry In Me.CompanyBankTable
                            bankAddress = ""
                            If Not IsDBNull(CType(CompanybankEntry.Value, DataRow).Item("CoBankAddr")) Then
                                bankAddress = CStr(CType(CompanybankEntry.Value, DataRow).Item("CoBankAddr"))
                                If bankAddress.Length > 20 Then bankAddress = bankAddress.Substring(0, 20)
                            End If
                            ' With a primary key set, LoadDataRow updates the row that has the
                            ' same SortCode instead of adding a second one. The address is cut to
                            ' its first 20 characters and the name is left at its full length.
                            .LoadDataRow(New Object() {bankAddress,
                                                       CType(CompanybankEntry.Value, DataRow).Item("CoBankCode"),
                                                          CType(CompanybankEntry.Value, DataRow).Item("CoBankName")}, True)
                        Next
                        ' Employee banks are added only where the sort code is not already
                        ' present. Company details therefore win over an employee's, and each sort
                        ' code appears once.
                        For Each EmployeebankEntry In EmployeesTable
                            ' A code of -- is treated like a blank one, meaning no bank.
                            If (CType(EmployeebankEntry.Value, DataRow)("BankCode").ToString.Trim <> "") And
                                (CType(EmployeebankEntry.Value, DataRow)("BankCode").ToString.Trim <> "--") And
                                Not .Rows.Contains(CType(EmployeebankEntry.Value, DataRow)("BankCode").ToString.Trim) Then
                                Dim bankBranch As String
                                Dim bankName As String
                                bankBranch = CType(EmployeebankEntry.Value, DataRow)("BankBran").ToString
                                If bankBranch.Length > 20 Then
                                    ' The branch is cut to 20 characters and the name to 30, and
                                    ' each is trimmed only when it was cut.
                                    bankBranch = Left(bankBranch, 20).Trim
                                End If
                                bankName = CType(EmployeebankEntry.Value, DataRow)("BankName").ToString
                                If bankName.Length > 30 Then
                                    bankName = Left(bankName, 30).Trim
                                End If
                                .LoadDataRow(New Object() {bankBranch,
                                                           CType(EmployeebankEntry.Value, DataRow)("BankCode"),
                                                           bankName}, True)
                            End If
                        Next
                    Catch ex As Exception
                        ExceptionLogger.LogException(ex)
                        blnPass = False
                        Return blnPass
                    End Try
                End With
                ' COMPANYBANKS TABLE
                Dim companybankTable As New DataTable
                With companybankTable
                    .Columns.Add("BankSortCode", GetType(String))
                    .Columns.Add("AccountNo", GetType(String))
                    .Columns.Add("AccountName", GetType(String))
                    .Columns.Add("BankSpare1", GetType(String))
                    .Columns.Add("BankSpare2", GetType(String))
                    .Columns.Add("IncludeInEPS", GetType(Boolean))
                    Dim bankRow As DataRow
                    Dim coBankEntry As DictionaryEntry
                    For Each coBankEntry In Me.CompanyBankTable
                        Try
                            bankRow = CType(coBankEntry.Value, DataRow)
                            ' Padding to 30 spaces before taking Substring(0, 30) shortens long
                            ' names without throwing on short ones. For example, Example Co
                            ' becomes 40 characters, is cut to 30 and trims back to Example Co. If
                            ' m_CompanyName was never set, the result is an empty string.
                            m_CompanyName += Space(30)
                            m_CompanyName = m_CompanyName.Substring(0, 30).Trim
                            ' DirectCast to String throws on a DBNull reference, which logs the
                            ' error and ends the step before anything is written.
                            .LoadDataRow(New Object() {DirectCast(bankRow("CoBankCode"), String).ToString,
                                                   DirectCast(bankRow("CoBankAcNo"), String).ToString,
                                                   m_CompanyName,
                                                   DirectCast(bankRow("CoBankRef1"), String).ToString,
                                                   DirectCast(bankRow("CoBankRef2"), String).ToString,
                                                   DirectCast(bankRow("CoBankUseInEPS"), Boolean)}, True)
                        Catch ex As Exception
                            ExceptionLogger.LogException(ex)
                            blnPass = False
                            Return blnPass
                        End Try
                    Next
                End With
                ' Load Banks
                With m_DALService.InputData
                    .DataTable = New DataTable
                    .DataTable = bankNamesTable.Copy
                    ' All branch rows are written before any company account row.
                    .DataRequirement = "WRITEBANKS"
                    .Company = m_Company

                    Dim bankRow As DataRow
                    For Each bankRow In .DataTable.Rows
                        Try
                            m_DALService.CurrentRow = bankRow
                            m_DALService.ProcessData()
                        Catch ex As Exception
                            ExceptionLogger.LogException(ex)
                            blnPass = False
                            Return blnPass
                        End Try
                    Next

                    ' Load Company Banks
                    .DataTable = New DataTable
                    .DataTable = companybankTable.Copy
                    ' This runs only after every branch row has been written, because a failed
                    ' branch write returns before it.
                    .DataRequirement = "WRITECOMPANYBANKS"
                    .Company = m_Company

                    For Each bankRow In .DataTable.Rows
                        Try
                            m_DALService.CurrentRow = bankRow
                            m_DALService.ProcessData()
                        Catch ex As Exception
                            ExceptionLogger.LogException(ex)
                            blnPass = False
                            Return blnPass
                        End Try
                    Next
                End With
            End If
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
            blnPass = False
        End Try
        Return blnPass
    End Function
#End Region

End Class
