Imports Brarozo.App.Conversion.ExceptionHandler
Imports Brarozo.App.Conversion.Common


Partial Public Class ComplexTypes
    Implements IFlow

#Region "Private Fields"

#End Region

#Region " Rate a Salary "

    ''' <summary>
    ''' Reads rate/salary rows and merges them into EmployeeStdRatesTable keyed by EmpNo. It
    ''' builds one hours/rate row per merged employee, then builds one-row company rate and
    ''' factor tables and a two-row narrative table. These are written in a fixed order:
    ''' employee rates, company rates, factors, narratives, then one blank narrative. Returns
    ''' False if any step logged an error, but later steps still run.
    ''' </summary>
    Private Function WriteSalaryAndRates() As Boolean

        ' Starts True and is only ever cleared by a logged failure. The read result on the
        ' next assignment overwrites it, and every step after that can only set it to False.
        Dim bSuccess As Boolean = True
        Dim drEmployee As DataRow
        Dim sEmployeeId As String
        Dim sPayFrequency As String
        Dim dStdHours As Decimal
        Dim drEmployeeIDs As DataRow
        Dim nEmployeeNumber As Integer
        Dim bMonthlyHours As Boolean
        Dim dtEmployeeRates As DataTable

        Try

            Dim i As Integer

            'Get the Rate Salary data from 10K
            bSuccess = GetPMEntities("GetRateSalary", Nothing)

            ' When the read fails, nothing is merged or written and the method returns False.
            If bSuccess Then
                With m_DALService
                    ' Copied so that later ProcessData calls, which can replace OutputData, do
                    ' not change the rows being merged.
                    m_EmployeeTable = .OutputData.DataTable.Copy

                    'Merge the Employees data into the Employee Standard Rates table
                    For Each drEmployee In m_EmployeeTable.Rows
                        Try
                            ' A row is merged only when RateInd is not "A" and either RateInd
                            ' is "H" or PayFreq is "M". For example, RateInd "S" with PayFreq
                            ' "W" is skipped, while RateInd "S" with PayFreq "M" is merged.
                            If Not drEmployee("RateInd").ToString.ToUpper = "A" And (drEmployee("RateInd").ToString.ToUpper = "H" Or drEmployee("PayFreq").ToString.ToUpper = "M") Then 'DO NOT INTEGRATE "AUTO-PAY" ROWS --OR-- THE 'RATE IND OF 'H'
                                ' An employee already in the collection keeps its stored row,
                                ' and only PayRate and StdHours are overwritten. A new EmpNo
                                ' stores the source row itself, so its StdHours is not zeroed
                                ' here even when PayFreq is "M".
                                If EmployeeStdRatesTable.ContainsKey(drEmployee("EmpNo").ToString) Then
                                    EmployeeStdRatesTableRow(drEmployee("EmpNo").ToString)("PayRate") = drEmployee("PayRate")

                                    'Standard Hours for a Monthly paid employee is not recorded in 10K.
                                    'Therefore set the values on the Employee Rates table to zero.
                                    If drEmployee("PayFreq").ToString.ToUpper = "M" Then
                                        EmployeeStdRatesTableRow(drEmployee("EmpNo").ToString)("StdHours") = 0
                                    Else
                                        EmployeeStdRatesTableRow(drEmployee("EmpNo").ToString)("StdHours") = drEmployee("StdHours")
                                    End If


                                Else
                                    ' Duplicate EmpNo rows in the source therefore leave the
                                    ' last qualifying row's rate and hours on the first stored
                                    ' row.
                                    EmployeeStdRatesTable.Add(drEmployee("EmpNo").ToString, drEmployee)
                                End If
                            End If


                        Catch ex As Exception
                            ExceptionLogger.LogException(ex)
                            bSuccess = False
                        End Try
                    Next
                End With

                'Setup Employee Hours/Rates Table for DAL
                dtEmployeeRates = New DataTable

                ' Column order here must match the object arrays passed to LoadDataRow below.
                ' The table has no primary key, so every LoadDataRow call appends a new row.
                With dtEmployeeRates
                    .Columns.Add("EmployeeNo", GetType(System.Int32))
                    .Columns.Add("RateNo", GetType(System.Int16))
                    .Columns.Add("Hours", GetType(System.Decimal))
                    .Columns.Add("Rate", GetType(System.Decimal))
                    .Columns.Add("FactorNo", GetType(System.Int16))
                    .Rows.Clear()
                    'The Rate/Salary details are loaded directly onto the Employee Rate Table
                    'without any fales/single factor handling requirement.

                    ' Update the selected Employee's Salary details
                    For Each entry As DictionaryEntry In EmployeeStdRatesTable
                        Try
                            ' DirectCast requires PayFreq to be a String and StdHours and
                            ' PayRate to be Decimal in the stored row. Any other column type
                            ' throws, which is logged, clears bSuccess and skips only this
                            ' entry.
                            sPayFrequency = DirectCast((CType(entry.Value, DataRow))("PayFreq"), String)
                            dStdHours = DirectCast((CType(entry.Value, DataRow))("StdHours"), Decimal)
                            ' For PayFreq "2" or "4", the hours are multiplied by that number.
                            ' For example, StdHours 37.5 with PayFreq "2" becomes 75.
                            If sPayFrequency = "2" Or sPayFrequency = "4" Then
                                dStdHours *= CInt(sPayFrequency)
                            End If
                            bMonthlyHours = False
                            ' dPayrate may be converted to an hourly rate below. The hours
                            ' value then sent is the adjusted dStdHours, not the stored
                            ' StdHours.
                            Dim dPayrate As Decimal = DirectCast(CType(entry.Value, DataRow)("PayRate"), Decimal)
                            If sPayFrequency = "M" And (Not DirectCast(CType(entry.Value, DataRow)("RateInd"), String) = "H") Then
                                If dStdHours > 0 And dPayrate > 0 Then
                                    ' Divides the monthly pay by the hours and truncates to
                                    ' four decimal places, then sends zero hours. For example,
                                    ' PayRate 2000 and StdHours 162.5 give 12.30769…; times
                                    ' 10000 that is 123076.9, Int gives 123076, and divided
                                    ' back the result is 12.3076.
                                    dPayrate = Int(((dPayrate / dStdHours) * 10000)) / 10000
                                    dStdHours = 0
                                Else
                                    ' If hours or rate is zero or negative, the flag is set
                                    ' and no rate row is written for this employee at all.
                                    bMonthlyHours = True ' Cannot divide zero.
                                End If

                            End If

                            ' Monthly employees with RateInd "H" keep their PayRate unchanged
                            ' and are always sent with zero hours.
                            If sPayFrequency = "M" And DirectCast(CType(entry.Value, DataRow)("RateInd"), String) = "H" Then
                                dStdHours = 0
                            End If


                            ' Only entries not flagged above reach the ID lookup and get a
                            ' rate row.
                            If Not bMonthlyHours Then
                                sEmployeeId = CType((CType(entry.Value, DataRow)("EmpNo")), String)
                                ' If Find returns Nothing, the indexer on the next line
                                ' throws. The error is logged and this employee is left out.
                                drEmployeeIDs = m_EmployeeIDs.Rows.Find(sEmployeeId.Trim)
                                ' Val reads the leading number of the stored ID text, so
                                ' "00123" becomes 123. Text with no leading digits becomes 0.
                                nEmployeeNumber = CInt(Val(drEmployeeIDs("EmployeeNo").ToString))

                                ' Every employee row is written as rate number 1 with factor
                                ' number 1. The True argument accepts the row, so it is not
                                ' marked as added.
                                .LoadDataRow(New Object() {nEmployeeNumber, 1, dStdHours, dPayrate, 1}, True)

                            End If

                        Catch ex As Exception
                            ExceptionLogger.LogException(ex)
                            bSuccess = False
                        End Try
                    Next
                End With


                'Setup Company Rates Table
                Dim dtCompanyRates As DataTable = New DataTable

                Try
                    ' Builds one company rate row. The object array order must match RateNo,
                    ' NarrativeNo, QualifyingEarnings, PensionableEarnings.
                    With dtCompanyRates
                        .Columns.Add("RateNo", GetType(System.Int16))
                        .Columns.Add("NarrativeNo", GetType(System.Int32))
                        .Columns.Add("QualifyingEarnings", GetType(System.Int16))
                        .Columns.Add("PensionableEarnings", GetType(System.Int32))
                        .Rows.Clear()

                        ' Rate 1 uses narrative 1 and a qualifying flag of 1. The pensionable
                        ' value comes from GetPensionableRate and is converted to Int32 by the
                        ' column type.
                        .LoadDataRow(New Object() {1, 1, 1, GetPensionableRate()}, True)
                        'Also include Pensionable Rate
                    End With
                Catch ex As Exception
                    ExceptionLogger.LogException(ex)
                    bSuccess = False
                End Try


                'Setup Company Rate Factors Table
                Dim dtCompanyFactors As DataTable = New DataTable

                Try
                    With dtCompanyFactors
                        .Columns.Add("NarrativeNo", GetType(System.Int32))
                        .Columns.Add("FactorValue", GetType(System.Decimal))
                        .Rows.Clear()
                        ' One factor row is built: narrative number 2 with factor value 1.0.
                        .LoadDataRow(New Object() {2, 1.0}, True)
                    End With
                Catch ex As Exception
                    ExceptionLogger.LogException(ex)
                End Try

                'Setup Narratives Table for Rate Factor
                Dim narrativesArray As ArrayList = New ArrayList
                ' Two narratives are loaded in order, so "Basic Pay" is sent as narrative 1
                ' and "Basic" as narrative 2, because the write loop passes the row index plus
                ' one.
                Dim dtCompanyNarratives As DataTable = New DataTable

                With dtCompanyNarratives
                    Try
                        .Columns.Add("Narrative", GetType(System.String))
                        narrativesArray.Add("Basic Pay")
                        narrativesArray.Add("Basic")
                        .Rows.Clear()
                        'Just place the base pay value from the Factor Values Table.
                        For i = 0 To 1
                            .LoadDataRow(New Object() {narrativesArray(i)}, True)
                        Next
                    Catch ex As Exception
                        ExceptionLogger.LogException(ex)
                        bSuccess = False
                    End Try
                End With

                ' Every write below reuses the same InputData object. For each write,
                ' DataTable, DataRequirement and Company must all be set before the
                ' ProcessData loop, because ProcessData reads them together with CurrentRow.
                With m_DALService.InputData
                    'Write to Company HR

                    Try
                        'Write Basic Rate record on the Company's Hours/Rates Tab.

                        .DataTable = New DataTable
                        ' The New DataTable on the line above is replaced at once by this
                        ' copy. The copy keeps the DAL from holding the locally built table.
                        .DataTable = dtEmployeeRates.Copy
                        .DataRequirement = "WRITERATES"
                        .Company = m_Company

                        ' The whole loop shares one Try. A failure on one employee's row logs
                        ' the error and stops the rows after it, unlike the factor and
                        ' narrative loops below, which catch per row.
                        For Each drEmployee In .DataTable.Rows
                            m_DALService.CurrentRow = drEmployee
                            m_DALService.ProcessData()
                        Next drEmployee
                    Catch ex As Exception
                        ExceptionLogger.LogException(ex)
                        bSuccess = False
                    End Try

                    'Set Break Point for Basic Rate on the Set Break Points Tab.


                    Try
                        'Write Basic Rate record on the Company's Break Points Tab.

                        .DataTable = New DataTable
                        .DataTable = dtCompanyRates.Copy
                        ' The company rate row is sent with whatever CriteriaValues are left
                        ' in InputData, because they are not reset for this write.
                        .DataRequirement = "WRITECOMPANYRATES"
                        .Company = m_Company

                        For Each drEmployee In .DataTable.Rows
                            m_DALService.CurrentRow = drEmployee
                            m_DALService.ProcessData()
                        Next drEmployee

                    Catch ex As Exception
                        ExceptionLogger.LogException(ex)
                        bSuccess = False
                    End Try

                    'Lounch Rate Name and Factor on the Company's Set Factors Tab.

                    .DataTable = New DataTable
                    .DataTable = dtCompanyFactors.Copy
                    .DataRequirement = "WRITECOMPANYFACTORS"
                    .Company = m_Company

                    ' Each row gets a fresh criteria list holding its 1-based position. With
                    ' the single factor row built above, the criteria value sent is 1.
                    For i = 0 To .DataTable.Rows.Count - 1
                        Try
                            m_DALService.CurrentRow = .DataTable.Rows(i)
                            With m_DALService.InputData
                                If .CriteriaValues Is Nothing Then
                                    .CriteriaValues = New ArrayList
                                Else
                                    .CriteriaValues.Clear()
                                End If
                                ' The list is created on first use and cleared afterwards, so
                                ' exactly one criteria value is present for each ProcessData
                                ' call.
                                .CriteriaValues.Add(i + 1) 'Narrative No
                            End With
                            m_DALService.ProcessData()

                        Catch ex As Exception
                            ExceptionLogger.LogException(ex)
                            bSuccess = False
                        End Try
                    Next i

                    'Set Rate Factor Narratives on the Set Factors Tab.

                    .DataTable = New DataTable
                    .DataTable = dtCompanyNarratives.Copy
                    .DataRequirement = "WRITECOMPANYRATEFACTORNARRATIVES"
                    .Company = m_Company

                    ' Same pattern as the factor loop: row 0 ("Basic Pay") is sent with
                    ' criteria 1 and row 1 ("Basic") with criteria 2.
                    For i = 0 To .DataTable.Rows.Count - 1
                        Try
                            m_DALService.CurrentRow = .DataTable.Rows(i)
                            With m_DALService.InputData
                                If .CriteriaValues Is Nothing Then
                                    .CriteriaValues = New ArrayList
                                Else
                                    .CriteriaValues.Clear()
                                End If
                                .CriteriaValues.Add(i + 1) 'Narrative No
                            End With
                            m_DALService.ProcessData()
                        Catch ex As Exception
                            ExceptionLogger.LogException(ex)
                            bSuccess = False
                        End Try
                    Next i

                    'Set Blank Narrative on the Factors Tab

                    Try

                        ' At this point .DataTable is the narrative copy. Clearing its rows
                        ' keeps its single "Narrative" column, so the one-value blank row
                        ' below fits it. The CriteriaValues from the last narrative (2) are
                        ' still set when the blank row is sent.
                        .DataTable.Rows.Clear()

                        'Set up DAL to send BLANKRATEFACTORNARRATIVE
                        .DataRequirement = "WRITEBLANKRATEFACTORNARRATIVE"
                        .Company = m_Company

                        ' dtBlank refers to the same table as InputData.DataTable, so the row
                        ' loaded here is the row the DAL then holds.
                        Dim dtBlank As DataTable = m_DALService.InputData.DataTable
                        dtBlank.LoadDataRow(New Object() {""}, True)

                        'Send the Data to the DAL
                        m_DALService.CurrentRow = (dtBlank.Rows(0))
                        ' Setting dtBlank to Nothing only drops the local reference. The row
                        ' is still reachable through CurrentRow and InputData.DataTable.
                        dtBlank = Nothing
                        m_DALService.ProcessData()

                    Catch ex As Exception
                        ExceptionLogger.LogException(ex)
                        bSuccess = False
                    End Try

                End With


            End If

        Catch ex As Exception
            ExceptionLogger.LogException(ex)
            bSuccess = False
        End Try

        ' True only when the read succeeded and no merge, build or write step logged an
        ' exception.
        Return bSuccess

    End Function

#End Region

#Region " Write Auto Enrolment Wizard Progress "

    ''' <summary>
    ''' Writes Milestone/Month End dates for each process to the Database.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function WriteAEWizardProgress() As Boolean
        Dim drCompany As DataRow
        Dim dtWizard As DataTable
        ' Cleared by any logged failure. Each flag's row is added and sent independently, so
        ' one failure does not stop the others.
        Dim bSuccess As Boolean = True

        Try

            dtWizard = New DataTable

            'Clear and Configure the DataTable to extract the AEW settings from 10K.
            '-----------------------------------------------------------------------
            'Set the "Name" and "Value" column names for the new DataTable
            dtWizard.Columns.Add("Name", GetType(System.String))
            dtWizard.Columns.Add("Value", GetType(System.String))

            'Clear the DALInputData Criterias, as this method will be repetitive.
            '--------------------------------------------------------------------
            m_DALService.InputData.CriteriaValues.Clear()
            ' CriteriaValues was cleared just above so that values left by an earlier step,
            ' such as a narrative number, are not used as criteria for this read. That Clear
            ' call requires CriteriaValues to exist already.
            bSuccess = GetPMEntities("GetAEWizardProgress", Nothing)

            If bSuccess Then
                ' If the read returns no rows, dtWizard stays empty. The send loop below still
                ' sets up the write but sends nothing, and the method returns True.
                If m_DALService.OutputData.DataTable.Rows.Count > 0 Then
                    m_CompTable = m_DALService.OutputData.DataTable.Copy
                    ' Only the first row is read. Any further rows are ignored.
                    drCompany = m_CompTable.Rows(0) 'Always a single record, no need to loop.

                    'Load Month End details for the DataTable
                    '----------------------------------------
                    Dim sColumnName As String
                    Dim sColumnValue As String
                    Dim bContactComplete As Boolean
                    Dim bAssessComplete As Boolean
                    Dim bEarningsComplete As Boolean
                    Dim bPostponeComplete As Boolean
                    Dim bDeclareComplete As Boolean

                    'Rename the contact, assess, earnings, postpone, declaration and output milestone flags
                    '----------------------------------------------------------------------------------------
                    bContactComplete = DataUtilities.GetSafeBoolean(drCompany("AW_NominateContactComplete"))
                    bAssessComplete = DataUtilities.GetSafeBoolean(drCompany("AW_AssessWorkforceComplete"))
                    bEarningsComplete = DataUtilities.GetSafeBoolean(drCompany("AW_EarningsComplete"))
                    bPostponeComplete = DataUtilities.GetSafeBoolean(drCompany("AW_PostponementPeriodComplete"))
                    bDeclareComplete = DataUtilities.GetSafeBoolean(drCompany("AW_DeclarationComplianceComplete"))

                    'Write the AEW Admin milestone record to the dataTable
                    '-----------------------------------------------------
                    If AEWAdminComplete() Then
                        ' A milestone gets a Name/"YES" row only when it is complete.
                        ' Incomplete milestones produce no row, so nothing is written for them
                        ' rather than a "NO". Rows are added in this order: Admin, Output,
                        ' Contact, Assess, Earnings, Postpone, Declare.
                        sColumnName = "AEWAdminComplete"
                        sColumnValue = "YES"

                        Try
                            dtWizard.LoadDataRow(New Object() {sColumnName, sColumnValue}, True)

                        Catch ex As Exception
                            ExceptionLogger.LogException(ex)
                            bSuccess = False
                        End Try
                    End If

                    'Write the AEW Output milestone record to the dataTable
                    '------------------------------------------------------
                    If AEWOutputComplete() Then
                        sColumnName = "AEWOutputComplete"
                        sColumnValue = "YES"

                        Try
                            dtWizard.LoadDataRow(New Object() {sColumnName, sColumnValue}, True)

                        Catch ex As Exception
                            ExceptionLogger.LogException(ex)
                            bSuccess = False
                        End Try
                    End If

                    'Write the AEW Contact milestone record to the dataTable
                    '-------------------------------------------------------
                    If bContactComplete Then
                        ' dtWizard has no primary key, so each LoadDataRow appends a separate
                        ' Name/Value row.
                        sColumnName = "AEWContactComplete"
                        sColumnValue = "YES"

                        Try
                            dtWizard.LoadDataRow(New Object() {sColumnName, sColumnValue}, True)

                        Catch ex As Exception
                            ExceptionLogger.LogException(ex)
                            bSuccess = False
                        End Try
                    End If

                    'Write the AEW Assess milestone record to the dataTable
                    '------------------------------------------------------
                    If bAssessComplete Then
                        sColumnName = "AEWAssessComplete"
                        sColumnValue = "YES"

                        Try
                            dtWizard.LoadDataRow(New Object() {sColumnName, sColumnValue}, True)

                        Catch ex As Exception
                            ExceptionLogger.LogException(ex)
                            bSuccess = False
                        End Try
                    End If


                    'Write the AEW Earnings milestone record to the dataTable
                    '--------------------------------------------------------
                    If bEarningsComplete Then
                        sColumnName = "AEWEarningsComplete"
                        sColumnValue = "YES"

                        Try
                            dtWizard.LoadDataRow(New Object() {sColumnName, sColumnValue}, True)

                        Catch ex As Exception
                            ExceptionLogger.LogException(ex)
                            bSuccess = False
                        End Try
                    End If

                    'Write the AEW Postponement milestone record to the dataTable
                    '-------------------------------------------------------------
                    If bPostponeComplete Then
                        sColumnName = "AEWPostponeComplete"
                        sColumnValue = "YES"

                        Try
                            dtWizard.LoadDataRow(New Object() {sColumnName, sColumnValue}, True)

                        Catch ex As Exception
                            ExceptionLogger.LogException(ex)
                            bSuccess = False
                        End Try
                    End If

                    'Write the AEW Declaration milestone record to the dataTable
                    '------------------------------------------------------------
                    If bDeclareComplete Then
                        sColumnName = "AEWDeclareComplete"
                        sColumnValue = "YES"

                        Try
                            dtWizard.LoadDataRow(New Object() {sColumnName, sColumnValue}, True)

                        Catch ex As Exception
                            ExceptionLogger.LogException(ex)
                            bSuccess = False
                        End Try
                    End If

                End If


                'And Finally, set up DAL to send AEWizardProgress below.
                '-------------------------------------------------------
                With m_DALService.InputData
                    .DataTable = New DataTable
                    ' The copy is what the DAL receives. Each of its rows is sent as its own
                    ' ProcessData call under "WRITEAEWizardProgress".
                    .DataTable = dtWizard.Copy
                    .DataRequirement = "WRITEAEWizardProgress"
                    .Company = m_Company

                    'Send the Data to the DAL
                    For Each drCompany In .DataTable.Rows
                        ' Each row has its own Try, so one failed milestone write is logged
                        ' and the remaining milestones are still sent.
                        Try
                            m_DALService.CurrentRow = drCompany
                            m_DALService.ProcessData()

                        Catch ex As Exception
                            ExceptionLogger.LogException(ex)
                            bSuccess = False
                        End Try
                    Next drCompany

                End With

            End If

        Catch ex As Exception
            ExceptionLogger.LogException(ex)
            bSuccess = False

            ' Returns the same value as the final Return. By this point bSuccess is always
            ' False.
            Return bSuccess
        End Try

        Return bSuccess

    End Function

    ''' <summary>
    ''' Reads the company pension row and writes its NEST and contribution-withholding flags as
    ''' Name/Value rows. It uses the same "WRITEAEWizardProgress" requirement as
    ''' WriteAEWizardProgress. Unlike that method, it sends nothing when the read returns no
    ''' rows, because the send is inside the row-count check.
    ''' </summary>
    Private Function WriteCompanySettings() As Boolean
        Dim drCompany As DataRow
        Dim dtWizard As DataTable
        Dim bSuccess As Boolean = True

        Try

            dtWizard = New DataTable

            'Clear and Configure the DataTable to extract the AEW settings from 10K.
            '-----------------------------------------------------------------------
            'Set the "Name" and "Value" column names for the new DataTable
            dtWizard.Columns.Add("Name", GetType(System.String))
            dtWizard.Columns.Add("Value", GetType(System.String))

            'Clear the DALInputData Criterias, as this method will be repetitive.
            '--------------------------------------------------------------------
            m_DALService.InputData.CriteriaValues.Clear()

            ' As in WriteAEWizardProgress, criteria were cleared just above so that earlier
            ' values do not filter this read.
            bSuccess = GetPMEntities("GetCompanyPension", Nothing)

            If bSuccess Then
                If m_DALService.OutputData.DataTable.Rows.Count > 0 Then
                    m_CompTable = m_DALService.OutputData.DataTable.Copy
                    drCompany = m_CompTable.Rows(0) 'Always a single record, no need to loop.

                    'Load Month End details for the DataTable
                    '----------------------------------------
                    Dim sColumnName As String
                    Dim sColumnValue As String
                    ' The "Send-NEST" row is only added when the flag is True. When False, no
                    ' row is sent, rather than one with "N".
                    Dim bNEST As Boolean

                    'Write the NEST AE file flag
                    '----------------------------
                    bNEST = DataUtilities.GetSafeBoolean(drCompany("WPRSendNESTFile"))

                    'Write the NEST AE flag
                    '-----------------------------------------------------
                    If bNEST Then
                        sColumnName = "Send-NEST"
                        sColumnValue = "Y"

                        Try
                            dtWizard.LoadDataRow(New Object() {sColumnName, sColumnValue}, True)

                        Catch ex As Exception
                            ExceptionLogger.LogException(ex)
                            bSuccess = False
                        End Try
                    End If

                    'Write the Contributions Withholding flag
                    '----------------------------------------
                    sColumnName = "WithholdContribs"
                    ' Always written, unlike Send-NEST: "Y" when the flag reads True,
                    ' otherwise "N". CStr is needed because IIf returns Object.
                    sColumnValue = CStr(IIf(DataUtilities.GetSafeBoolean(drCompany("WPRWithholdContributions")), "Y", "N"))
                    Try
                        dtWizard.LoadDataRow(New Object() {sColumnName, sColumnValue}, True)

                    Catch ex As Exception
                        ExceptionLogger.LogException(ex)
                        bSuccess = False
                    End Try


                    'And Finally, set up DAL to send AEWizardProgress below.
                    '-------------------------------------------------------
                    With m_DALService.InputData
                        .DataTable = New DataTable
                        .DataTable = dtWizard.Copy
                        ' Both rows go through the same Name/Value write that the wizard
                        ' progress uses, with the same Company set just below.
                        .DataRequirement = "WRITEAEWizardProgress"
                        .Company = m_Company

                        'Send the Data to the DAL
                        For Each drCompany In .DataTable.Rows
                            Try
                                m_DALService.CurrentRow = drCompany
                                m_DALService.ProcessData()

                            Catch ex As Exception
                                ExceptionLogger.LogException(ex)
                                bSuccess = False
                            End Try
                        Next drCompany
                    End With

                End If

            End If

        Catch ex As Exception
            ExceptionLogger.LogException(ex)
            bSuccess = False

            ' Same as the final Return; bSuccess is always False here.
            Return bSuccess
        End Try

        Return bSuccess

    End Function

    ''' <summary>
    ''' Writes one pension item row holding its qualifying and pensionable earnings flags under
    ''' "WRITEAEPensionSettings". Nothing is read first, so the row is built only from the
    ''' arguments. Returns False if building or sending the row logged an error.
    ''' </summary>
    Private Function WritePensionSettings(ByVal Item As Integer, ByVal QualifyingEarnings As Boolean, ByVal PensionableEarnings As Boolean) _
                As Boolean
        Dim drCompany As DataRow

        Dim dtWizard As DataTable
        Dim bSuccess As Boolean = True

        Try

            dtWizard = New DataTable

            'Clear and Configure the DataTable to extract the AEW settings from 10K.
            '-----------------------------------------------------------------------
            'Set the "Pension Item", "Q" and "P" column names for the new DataTable
            dtWizard.Columns.Add("Item", GetType(System.String))
            ' Item is an Integer loaded into a String column, so it is stored as its text. For
            ' example, 3 becomes "3".
            dtWizard.Columns.Add("QualifyingEarnings", GetType(System.Boolean))
            dtWizard.Columns.Add("PensionableEarnings", GetType(System.Boolean))

            'Clear the DALInputData Criterias, as this method will be repetitive.
            '--------------------------------------------------------------------
            m_DALService.InputData.CriteriaValues.Clear()

            'Write the Pension Item, QualifyingEarnings and PensionableEarnings flags
            '--------------------------------------------------------------------------
            Try
                ' The object array order must match Item, QualifyingEarnings,
                ' PensionableEarnings.
                dtWizard.LoadDataRow(New Object() {Item, QualifyingEarnings, PensionableEarnings}, True)

            Catch ex As Exception
                ExceptionLogger.LogException(ex)
                bSuccess = False
            End Try

            'And Finally, set up DAL to send AEPensions below.
            '-------------------------------------------------------
            With m_DALService.InputData
                .DataTable = New DataTable
                .DataTable = dtWizard.Copy
                ' Company is set together with the requirement, so the row is written for
                ' m_Company.
                .DataRequirement = "WRITEAEPensionSettings"
                .Company = m_Company

                'Send the Data to the DAL
                For Each drCompany In .DataTable.Rows
                    ' Only one row exists, so this loop makes a single ProcessData call.
                    Try
                        m_DALService.CurrentRow = drCompany
                        m_DALService.ProcessData()

                    Catch ex As Exception
                        ExceptionLogger.LogException(ex)
                        bSuccess = False
                    End Try
                Next drCompany
            End With


        Catch ex As Exception
            ExceptionLogger.LogException(ex)
            bSuccess = False

            Return bSuccess
        End Try

        ' False if loading or sending the row logged an exception, otherwise True.
        Return bSuccess

    End Function

#End Region ' End Write Auto Enrolment Wizard Progress

End Class
