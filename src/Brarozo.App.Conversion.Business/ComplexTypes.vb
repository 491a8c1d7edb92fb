Imports Brarozo.App.Conversion.DAL

Partial Public Class ComplexTypes
    Implements IFlow

    ''' <summary>
    ''' Tax year exposed to callers; nothing shown here reads or assigns it.
    ''' </summary>
    Public CurrentTaxYear As Integer
    '*****Variables for defaulting ------>
    Private m_Company As String
    ''' <summary>
    ''' This field, m_SCONCOSR and the two location fields below are read only by GetPMEntities,
    ''' which copies the locations onto the data service before every fetch.
    ''' </summary>
    Private m_SCONCOMP As String
    Private m_SCONCOSR As String
    Private m_PMDBLocation As String
    Private m_IPPDBLocation As String
    Private m_CompanyName As String = "" ' Name of the company being processed
    Private m_CompanySERStatus As Boolean = False ' SER status of the current company
    Private m_DepartmentsCount As Integer = 0 ' Departments Count

#Region "Classwide Variables"
    Private m_ConversionCompanyName As String
    Private m_CalendarInfo As Integer = 3
    Private m_TaxYear As Integer

    ''' <summary>
    ''' These four dates start as the same "01/01/0001" placeholder that DefaultData writes into
    ''' empty DateTime columns.
    ''' </summary>
    Private m_LastMonthlyDate As String = "01/01/0001"
    Private m_LastWeeklyDate As String = "01/01/0001"
    Private m_Last2WeeklyDate As String = "01/01/0001"
    Private m_last4WeeklyDate As String = "01/01/0001"
    Private m_lastMonthEndNo As Integer = 0
    Private m_lastPayWeek As String
    Private m_lastPayMonth As String
    ''' <summary>
    ''' A single data service is shared by every fetch, write and status save in the class. Each
    ''' GetPMEntities call clears its input and output tables, so a caller must copy
    ''' OutputData.DataTable before the next fetch or the rows are lost.
    ''' </summary>
    Private m_DALService As ServiceBusiness

    Private m_DataItemUsage As DataTable
    Private m_CurrentStatus As ConversionFlowStatuses
    ''' <summary>
    ''' Maps each step name to its Boolean result. The constructor seeds it, Process fills it,
    ''' and Validate saves every entry against the company.
    ''' </summary>
    Private m_Statuses As Hashtable

    Private m_GetCompanyData As Hashtable
    Private m_GetEmployeeData As Hashtable
    Private m_WriteCompanyData As Hashtable
    Private m_WriteEmployeeData As Hashtable

    '*********IPP Tables -------->
    Private m_StudentLoansTable As New Hashtable()
    Private m_CompanyBankTable As New Hashtable()
    Private m_EmployeeBankTable As New Hashtable()
    Private m_EmployeePaymentsTable As New Hashtable()
    Private m_EmployeesTable As New Hashtable()
    Private m_EmployeeStdRatesTable As New Hashtable()
    Private m_CompanyRatesTable As New Hashtable()
    Private m_CompanyTable As New Hashtable()
    Private m_CompCompTable As New Hashtable()
    ''' <summary>
    ''' Maps a column name to the value CheckFields writes when that column is DBNull. The
    ''' constructor seeds LastTax and HolPayTD with 0.
    ''' </summary>
    Private m_MetaFieldNames As New Hashtable()
    Private m_QPatternTable As New Hashtable()
    Private m_CompanyDepartmentTable As New Hashtable()
    Private m_EmpAttachmentsTable As New Hashtable()
    Private m_EarningsTable As New Hashtable()
    Private m_EmployeeWPRHashTable As New Hashtable()
    Private m_EmployeeImportTable As New DataTable
    Private m_CompanyDetailsTable As New DataTable
    Private m_NIGrossTable As New DataTable
    Private m_EmployeeTable As New DataTable
    Private m_QualifyingPatternTable As New DataTable
    Private m_AttachmentsTable As New DataTable
    Private m_CompTable As New DataTable
    Private m_DepartmentTable As New DataTable
    Private m_SSPGrossTable As New DataTable
    ''' <summary>
    ''' Copy of the GetEmpIDs result. PopulateEmployeeTable makes its second column the primary
    ''' key so rows can be looked up by that column.
    ''' </summary>
    Private m_EmployeeIDs As New DataTable
    Private m_CompanyTaxYear As New DataTable
    Private m_NIEarningsTable As New DataTable 'dummy target table for cashier actions not applied but used by previous gross query
    Private m_EmployeeWPRTable As New DataTable 'dummy target table for cashier actions to cater for key value added if going from stat entitlement to pensionable
    Private m_Employees2Table As New DataTable
    Private m_CompContactTable As New DataTable
    Private m_AEWProgress As New DataTable
    Private m_CompPayDeds As New DataTable
    Private m_EmployVAR As New DataTable
    Private m_PayCalendarTable As New DataTable 'pay calendar dates
    Private m_PayCalendarInfo As New DataTable 'pay calendar info
    Private m_EmpDefaults As New DataTable 'Employee defaults

    Private m_PayCodes As SortedList

    Private m_EmploymentAllowancePaid As Decimal
    Private m_EmployersNIRunningTotal As Decimal
    Private m_PayBill As Decimal
    Private m_AppLevyAllow As Decimal
    Private m_AppLevyPaid As Decimal
    '*********IPP Tables <--------
    Public Property IPPAdjustments As ConvertedAdjustments
#End Region

#Region "Classwide Methods"

    ''' <summary>
    ''' stageCompletion is called with each step's key right after that step's result is stored
    ''' in m_Statuses.
    ''' </summary>
    Public Event CompletedStage As CompletedStageEventHandler

    ''' <summary>
    ''' Clears and disposes a fixed set of working tables. One Try covers them all, so an
    ''' exception on one table skips every table after it. The fields still refer to the
    ''' disposed tables afterwards.
    ''' </summary>
    Public Sub CleanUp() Implements IFlow.CleanUp
        Try
            If Not m_CompanyDetailsTable Is Nothing Then
                m_CompanyDetailsTable.Clear()
                m_CompanyDetailsTable.Dispose()
            Else
                m_CompanyDetailsTable = Nothing
            End If

            If Not m_EmployeeTable Is Nothing Then
                m_EmployeeTable.Clear()
                m_EmployeeTable.Dispose()
            Else
                m_EmployeeTable = Nothing
            End If

            If Not m_QualifyingPatternTable Is Nothing Then
                m_QualifyingPatternTable.Clear()
                m_QualifyingPatternTable.Dispose()
            Else
                m_QualifyingPatternTable = Nothing
            End If

            If Not m_CompTable Is Nothing Then
                m_CompTable.Clear()
                m_CompTable.Dispose()
            Else
                m_CompTable = Nothing
            End If

            If Not m_EmployeeImportTable Is Nothing Then
                m_EmployeeImportTable.Clear()
                m_EmployeeImportTable.Dispose()
            Else
                m_EmployeeImportTable = Nothing
            End If

            If Not m_DepartmentTable Is Nothing Then
                m_DepartmentTable.Clear()
                m_DepartmentTable.Dispose()
            Else
                m_DepartmentTable = Nothing
            End If

            If Not m_SSPGrossTable Is Nothing Then
                m_SSPGrossTable.Clear()
                m_SSPGrossTable.Dispose()
            Else
                m_SSPGrossTable = Nothing
            End If

            If Not m_AttachmentsTable Is Nothing Then
                m_AttachmentsTable.Clear()
                m_AttachmentsTable.Dispose()
            Else
                m_AttachmentsTable = Nothing
            End If

            If Not m_CompPayDeds Is Nothing Then
                m_CompPayDeds.Clear()
                m_CompPayDeds.Dispose()
            Else
                m_CompPayDeds = Nothing
            End If

            If Not m_EmployVAR Is Nothing Then
                m_EmployVAR.Clear()
                m_EmployVAR.Dispose()
            Else
                m_EmployVAR = Nothing
            End If

        Catch ex As Exception
            ExceptionHandler.ExceptionLogger.LogException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Initialise class with default parameters
    ''' </summary>
    ''' <param name="nextCompany">Next company to be converted</param>
    ''' <remarks></remarks>
    Public Sub Initialise(ByVal nextCompany As Integer) Implements IFlow.Initialise

    End Sub

    ''' <summary>
    ''' Runs every conversion step in a fixed order. Each step's Boolean result is stored under
    ''' its name, so a step that returns False does not stop the steps after it. A step that
    ''' throws ends the sequence. The exception is logged and the function reaches its end
    ''' without a Return, which yields False.
    ''' </summary>
    Public Function Process() As Boolean Implements IFlow.Process
        Dim ret As Boolean = True
        Dim key As String
        Dim value As DictionaryEntry
        Try
            ' This stays Processing if a step throws, because the Completed assignment below
            ' is then never reached.
            m_CurrentStatus = ConversionFlowStatuses.Processing

            'Populate employee tables
            key = "Populate Employee Tables" : m_Statuses(key) = PopulateEmployeeTable() : stageCompletion(key)
            'Get NI Details
            key = "Get NI Details" : m_Statuses(key) = GetNIGross() : stageCompletion(key)
            ' Some keys, such as this one, were not seeded in the constructor. Assigning
            ' through the Hashtable indexer adds them, so Validate saves them too.
            key = "Add Other Details Complex Types" : m_Statuses(key) = WriteOthers() : stageCompletion(key)
            key = "Write Payroll Calendar" : m_Statuses(key) = WritePayrollCalendar() : stageCompletion(key)
            key = "Add Earnie Banks Complex Types" : m_Statuses(key) = WriteBanks() : stageCompletion(key)
            key = "Add Salary And Rates Complex Types" : m_Statuses(key) = WriteSalaryAndRates() : stageCompletion(key)
            key = "Add Compensation Figures Complex Types" : m_Statuses(key) = WriteCompFigs() : stageCompletion(key)
            key = "Add Qualifying Patterns Complex Types" : m_Statuses(key) = WriteQualifyingPattern() : stageCompletion(key)
            key = "Write Attachments" : m_Statuses(key) = WriteAttachments() : stageCompletion(key)
            key = "Write Employee Table Complex Types" : m_Statuses(key) = WriteIPPEmployeeTable() : stageCompletion(key)
            key = "Write Company Complex Types" : m_Statuses(key) = WriteCompany() : stageCompletion(key)
            key = "Write Nest Complex Types" : m_Statuses(key) = WriteNestDetails() : stageCompletion(key)
            key = "Write Employee Payments Table Complex Types" : m_Statuses(key) = WriteIPPEmployeePayments() : stageCompletion(key)
            key = "Write NIAdjustments Table Complex Types" : m_Statuses(key) = True : stageCompletion(key)
            key = "Write Previous Gross Complex Types" : m_Statuses(key) = WritePreviousGross() : stageCompletion(key)
            key = "Create Payment / Deductions Complex Types" : m_Statuses(key) = WritePayDedsTables() : stageCompletion(key)
            key = "Write Statutory Payments Complex Types" : m_Statuses(key) = WriteStatutoryPaymentsTables() : stageCompletion(key)
            key = "Write Employee Defaults" : m_Statuses(key) = WriteEmployeeDefaults() : stageCompletion(key)
            key = "Write Pension Funds Complex Types" : m_Statuses(key) = WritePensionFundDetails() : stageCompletion(key)
            key = "Write Employee Auto Enrolment Audit Complex Types" : m_Statuses(key) = WriteAEAuditDetails() : stageCompletion(key)
            key = "Write Employees 2 Complex Types" : m_Statuses(key) = WriteIPPEmployees2Details() : stageCompletion(key)
            key = "Write AE Wizard Progress" : m_Statuses(key) = WriteAEWizardProgress() : stageCompletion(key)
            key = "Write Company Settings" : m_Statuses(key) = WriteCompanySettings() : stageCompletion(key)
            key = "Write Company Returns" : m_Statuses(key) = WriteCompanyReturns() : stageCompletion(key)

            ' Completed is set even when some steps returned False. Only the loop below turns
            ' a failed step into a False result.
            m_CurrentStatus = ConversionFlowStatuses.Completed

            'Assess status of processing
            For Each value In m_Statuses
                ' Any single False entry makes the whole run fail. This includes seeded steps
                ' that never ran, since they still hold their initial False. Hashtable order
                ' is unspecified, but that does not change the result.
                If Not CBool(value.Value) Then
                    ret = False
                    Exit For
                End If
            Next

            Return ret

        Catch ex As Exception
            ExceptionHandler.ExceptionLogger.LogException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Saves one status record per m_Statuses entry: company, step name, and "True" or "False".
    ''' Each entry gets its own new one-column-set table, sent through the "AddConversionStatus"
    ''' requirement. An error on one entry is logged and the loop moves on, so the function
    ''' returns True regardless.
    ''' </summary>
    Public Function Validate() As Boolean Implements IFlow.Validate
        Dim value As DictionaryEntry
        Dim row As DataRow
        Dim values As Object()
        Dim result As Boolean = False
        For Each value In m_Statuses
            Try
                With m_DALService.InputData
                    .DataRequirement = "AddConversionStatus"
                    .DataTable = New DataTable("convstatus")
                    .DataTable.Columns.Add("CompanyName", GetType(String))
                    .DataTable.Columns.Add("Status", GetType(String))
                    .DataTable.Columns.Add("Details", GetType(String))
                    ' Boolean.ToString gives "True" or "False", so the Details column holds
                    ' the step result as text.
                    values = New Object() {m_Company, value.Key, value.Value.ToString()}
                    ' The new table has no primary key, so LoadDataRow always appends a row.
                    ' With True it also accepts the change, leaving the row Unchanged.
                    .DataTable.LoadDataRow(values, True)

                    For Each row In .DataTable.Rows
                        m_DALService.CurrentRow = row
                        m_DALService.ProcessData()
                    Next
                End With
            Catch ex As Exception
                ExceptionHandler.ExceptionLogger.LogException(ex)
            End Try
        Next
        Return True
    End Function

    ''' <summary>
    ''' Seeding every known step with False means any step Process never reaches counts as a
    ''' failure and is still reported by Validate.
    ''' </summary>
    Public Sub New()
        m_DALService = New ServiceBusiness()
        m_Statuses = New Hashtable()
        m_Statuses.Add("Populate Employee Tables", False)
        m_Statuses.Add("Get NI Details", False)
        m_Statuses.Add("Add Other Details Complex Types", False)
        m_Statuses.Add("Add Earnie Banks Complex Types", False)
        m_Statuses.Add("Add Salary And Rates Complex Types", False)
        m_Statuses.Add("Add Compensation Figures Complex Types", False)
        m_Statuses.Add("Add Qualifying Patterns Complex Types", False)
        m_Statuses.Add("Write Employee Table Complex Types", False)
        m_Statuses.Add("Write NIAdjustments Table Complex Types", False)
        m_Statuses.Add("Write Employee Payments Table Complex Types", False)
        m_Statuses.Add("Write Company Complex Types", False)
        m_Statuses.Add("Write Nest Complex Types", False)
        m_Statuses.Add("Write Pension Funds Complex Types", False)
        m_Statuses.Add("Write Employee Auto Enrolment Audit Complex Types", False)
        m_Statuses.Add("Write Previous Gross Complex Types", False)
        m_Statuses.Add("Write Attachments", False)
        m_Statuses.Add("Create Payment / Deductions Complex Types", False)
        m_Statuses.Add("Write Statutory Payments Complex Types", False)
        ' Defaults used by CheckFields. A DBNull in a LastTax or HolPayTD column becomes 0.
        m_MetaFieldNames.Add("LastTax", 0)
        m_MetaFieldNames.Add("HolPayTD", 0)
    End Sub

    ''' <summary>
    ''' Each lookup helper returns the row stored under the given key. A key that is absent
    ''' gives Nothing, because the Hashtable returns Nothing for missing keys and CType passes
    ''' Nothing through.
    ''' </summary>
    Private Function CompanyTableRow(ByVal item As String) As DataRow
        Return CType(m_CompanyTable(item), DataRow)
    End Function

    Private Function CompCompTableRow(ByVal item As String) As DataRow
        Return CType(m_CompCompTable(item), DataRow)
    End Function

    Private Function EmployeePaymentsTableRow(ByVal item As String) As DataRow
        Return CType(m_EmployeePaymentsTable(item), DataRow)
    End Function

    Private Function EmployeesTableRow(ByVal item As String) As DataRow
        Return CType(m_EmployeesTable(item), DataRow)
    End Function

    Private Function CompanyBankTableRow(ByVal item As String) As DataRow
        Return CType(m_CompanyBankTable(item), DataRow)
    End Function

    Private Function EmployeeStdRatesTableRow(ByVal item As String) As DataRow
        Return CType(m_EmployeeStdRatesTable(item), DataRow)
    End Function

    Private Function QualifyingPatternTableRow(ByVal item As String) As DataRow
        Return CType(m_QPatternTable(item), DataRow)
    End Function


    Private Function AttachmentsTableRow(ByVal item As String) As DataRow
        Return CType(m_EmpAttachmentsTable(item), DataRow)
    End Function

    Private Function StudentLoanTableRow(ByVal item As String) As DataRow
        Return CType(m_StudentLoansTable(item), DataRow)
    End Function

    Private Function NIEarningsTableRow(ByVal item As String) As DataRow
        Return CType(m_EarningsTable(item), DataRow)
    End Function

    Private Function EmployeeWPRTableRow(ByVal item As String) As DataRow
        Return CType(m_EmployeeWPRHashTable(item), DataRow)
    End Function
    ''' <summary>
    ''' Fetches one named data set from the old database into m_DALService.OutputData.DataTable.
    ''' There are three independent phases: reset the input and output, run the query and
    ''' default its nulls, then clear the request. Each phase logs its own exception and sets
    ''' the result False, but a failed reset does not stop the query from running.
    ''' </summary>
    Private Function GetPMEntities(ByVal dataRequirement As String, Optional ByRef criteriaValues As ArrayList = Nothing) As Boolean
        Dim ret As Boolean = True
        Try
            With m_DALService.InputData
                .DataRequirement = dataRequirement
                ' When no criteria are passed, CriteriaValues is not touched and keeps
                ' whatever the previous call set.
                If Not criteriaValues Is Nothing Then
                    .CriteriaValues = criteriaValues
                End If

                If .DataTable Is Nothing Then
                    .DataTable = New DataTable()
                Else
                    ' Removing both rows and columns stops the previous query's schema from
                    ' mixing with the next result.
                    .DataTable.Rows.Clear()
                    .DataTable.Columns.Clear()
                End If
                .Company = m_Company
            End With

            With m_DALService.OutputData
                .RecordsAffected = 0
                .InError = False
                .ErrorDesc = ""

                If .DataCollection Is Nothing Then
                    .DataCollection = New Hashtable()
                Else
                    .DataCollection.Clear()
                End If

                If .DataTable Is Nothing Then
                    .DataTable = New DataTable()
                Else
                    .DataTable.Rows.Clear()
                    .DataTable.Columns.Clear()
                End If

            End With
        Catch ex As Exception
            ExceptionHandler.ExceptionLogger.LogException(ex)
            ret = False
        End Try
        Try

            With m_DALService
                .PMDBLocation = m_PMDBLocation
                .IPPDBLocation = m_IPPDBLocation
                .ProcessData()
                ' DefaultData edits the output table in place, so its return value is not
                ' needed here.
                DefaultData(.OutputData.DataTable)
            End With
        Catch ex As Exception
            ExceptionHandler.ExceptionLogger.LogException(ex)
            ret = False
        End Try
        Try
            With m_DALService.InputData
                ' The requirement and company are blanked after the fetch. The output table is
                ' left alone because the caller still has to copy it.
                .DataRequirement = ""
                If Not .DataTable Is Nothing Then
                    .DataTable.Rows.Clear()
                    .DataTable.Columns.Clear()
                End If
                .Company = ""

            End With
        Catch ex As Exception
            ExceptionHandler.ExceptionLogger.LogException(ex)
            ret = False
        End Try

        Return ret
    End Function


    ''' <summary>
    ''' Replaces DBNull values in place, chosen by column type. Decimal, Short and Integer
    ''' columns get 0, String columns get "", and DateTime columns get "01/01/0001". Other
    ''' types, such as Boolean or Double, stay DBNull. It returns the same table instance. If an
    ''' error occurs it returns Nothing, and rows already processed keep their new values.
    ''' </summary>
    Private Function DefaultData(ByVal origDataSet As DataTable) As DataTable

        Dim currentColumn As DataColumn
        Dim row As DataRow
        Dim index As Integer

        Try
            For Each row In origDataSet.Rows
                For index = 0 To (origDataSet.Columns.Count - 1) Step 1
                    If IsDBNull(row.Item(index)) Then
                        currentColumn = origDataSet.Columns.Item(index)
                        If currentColumn.DataType Is GetType(System.Decimal) Then
                            row.Item(index) = 0
                        ElseIf currentColumn.DataType Is GetType(Short) Then
                            row.Item(index) = 0
                        ElseIf currentColumn.DataType Is GetType(Integer) Then
                            row.Item(index) = 0
                        ElseIf currentColumn.DataType Is GetType(String) Then
                            row.Item(index) = ""
                        ElseIf currentColumn.DataType Is GetType(DateTime) Then
                            ' Assigning this string to a DateTime column converts it to
                            ' January 1 of year 1. Day and month are both 1, so the culture's
                            ' date order does not matter.
                            row.Item(index) = "01/01/0001"
                        End If
                    End If
                Next index
            Next row

            Return origDataSet
        Catch ex As Exception
            ExceptionHandler.ExceptionLogger.LogException(ex)
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Sends the rows of the last fetch's output table to the named write requirement through
    ''' the shared data service.
    ''' </summary>
    Private Function PutData(ByVal dataRequirement As String, ByVal dt As DataTable) As Boolean
        Dim ret As Boolean = True
        Dim targetRow As DataRow

        With m_DALService

            Try

                .InputData.DataRequirement = dataRequirement
                'copy tables 
                For Each targetRow In .OutputData.DataTable.Rows
                    .InputData.DataTable.ImportRow(targetRow) 'a copy of the row, which stays in the previous output data table
                Next
                ' After this line the input and output tables are the same instance.
                ' ProcessData therefore receives exactly the rows the last GetPMEntities call
                ' returned.
                .InputData.DataTable = .OutputData.DataTable

                .ProcessData()


            Catch ex As Exception
                ExceptionHandler.ExceptionLogger.LogException(ex)
                ret = False
            End Try
        End With

        Return ret
    End Function
    ''' <summary>
    ''' First step of Process. Loads the employee import rows and indexes them by EmpNo, then
    ''' loads the employee ID table and sets its primary key for searching.
    ''' </summary>
    Private Function PopulateEmployeeTable() As Boolean
        Dim ret As Boolean = True
        Dim targetTableRow As DataRow
        Dim keyColumn As DataColumn
        Dim keys(0 To 1) As DataColumn
        Try
            ret = GetPMEntities("EMPLOYEEIMPORTVALUES")
            If ret = True Then
                ' The rows are copied because the next GetPMEntities call clears
                ' OutputData.DataTable.
                m_EmployeeImportTable = m_DALService.OutputData.DataTable.Copy
                For Each targetTableRow In m_EmployeeImportTable.Rows
                    Try
                        ' The same DataRow object is registered under its EmpNo in both
                        ' collections. If either Add throws, the error is logged, the step is
                        ' marked failed and the loop continues. If the second Add fails, the
                        ' row stays in the first collection only.
                        EmployeesTable.Add(targetTableRow.Item("EmpNo").ToString, targetTableRow)
                        EmployeePaymentsTable.Add(targetTableRow.Item("EmpNo").ToString, targetTableRow)
                    Catch ex As Exception
                        ExceptionHandler.ExceptionLogger.LogException(ex)
                        ret = False
                    End Try
                Next
            End If


            Try
                ' Employee IDs are fetched on their own call, which also clears the import
                ' output copied above. A failure of either fetch or of the indexing above
                ' leaves the step False.
                'Populate powermate table
                If GetPMEntities("GetEmpIDs") = True Then

                    m_EmployeeIDs = m_DALService.OutputData.DataTable.Copy
                    'Add the keys for the table for searching
                    ReDim keys(0 To 1)

                    keyColumn = New DataColumn

                    ' Index 1 is the second column of the GetEmpIDs result. It becomes the
                    ' only key column, so Rows.Find takes a single value.
                    keyColumn = m_EmployeeIDs.Columns.Item(1)
                    keys.SetValue(keyColumn, 0)
                    m_EmployeeIDs.PrimaryKey = keys

                Else
                    ret = False
                End If

            Catch ex As Exception
                ExceptionHandler.ExceptionLogger.LogException(ex)
                ret = False
            End Try

        Catch ex As Exception
            ExceptionHandler.ExceptionLogger.LogException(ex)
            ret = False
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' For each column whose name appears in m_MetaFieldNames, a DBNull value in Row is
    ''' replaced with the mapped default. For example, a DBNull LastTax becomes 0. Columns not
    ''' listed are left as they are.
    ''' </summary>
    Private Sub CheckFields(ByVal Cols As DataColumnCollection, ByRef Row As DataRow)

        Dim aCol As DataColumn

        For Each aCol In Cols

            Try
                ' DataColumn.ToString returns the column name here. If Row has no column by
                ' that name, Item throws, and the error is logged for that column only.
                If m_MetaFieldNames.Contains(aCol.ToString) AndAlso Row.Item(aCol.ToString) Is DBNull.Value Then
                    Row.Item(aCol.ToString) = m_MetaFieldNames.Item(aCol.ToString)
                End If
            Catch ex As Exception
                ExceptionHandler.ExceptionLogger.LogException(ex)
            End Try

        Next

    End Sub

#End Region

End Class
