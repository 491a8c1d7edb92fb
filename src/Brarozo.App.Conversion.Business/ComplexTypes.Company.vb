Imports Brarozo.App.Conversion.DAL
Imports System.IO
Imports Brarozo.App.Conversion.ExceptionHandler
Imports Brarozo.App.Conversion.Common

Partial Public Class ComplexTypes
    Implements IFlow

#Region "class definitions"

#Region "private members"

#End Region

#Region "properties"

#End Region

#End Region

#Region "private functions"

#Region "write functions"

    ''' <summary>
    ''' Builds one company row and hands it to the WRITECOMPANY request. It may also write one pay
    ''' frequency setting. The order is fixed: tax version, then tax year, then the pension,
    ''' allowance and levy lookups, which need CurrentTaxYear + 1, then the writes. Returns False
    ''' when a logged error or the last lookup failed. Earlier lookup failures are replaced by later
    ''' results because blnOK is reassigned on each call.
    ''' </summary>
    Private Function WriteCompany() As Boolean

        Dim dtVersionExpires As Date
        Dim eErr As Exception
        Dim blnOK As Boolean = True
        Dim PreviousVersionNo As Byte = 1
        Dim CurrentVersionNo As Byte = 1
        Dim iApprovalStatus As Integer = 0 'NEST-92, 93 O means Local Produced File as default
        Dim iAccReference As Integer = 0 'NEST-24, default to Existing Reference
        Dim strPreferencesString As String = "NNTFRM3YNYPJ000N000PNFFY"
        Dim sReportOptions As String

        Dim drComp As DataRow
        Dim dtStagingDate As Date = Nothing
        Dim iFundNo As Integer = 0
        Dim sNestEmpRefNo As String = ""
        Dim iNestPayFreq As Integer = 0
        ' Starts at -1 so that a company with no allowance row keeps -1. The Select below remaps
        ' only rows that were actually read.
        Dim iEmpAllowance As Integer = -1
        Dim dEmpAllowanceAmount As Decimal = 0
        Dim dtReEnrolmentDate As Date = Nothing
        Dim dtPreviousReEnrolmentDate As Date = Nothing
        Dim iDeferPeriodType As Integer = 0
        Dim iDeferPeriodLength As Integer = 0
        Dim iDeferPeriodEligibleType As Integer = 0
        Dim iDeferPeriodEligible As Integer = 0

        Dim iOEWarning As Integer = 0
        Dim iOEWarningTypeDays As Integer = 0

        ' Local alias for the shared service. Setting it to Nothing later clears only this
        ' reference; m_DALService keeps the object.
        Dim DALService As Brarozo.App.Conversion.DAL.ServiceBusiness = m_DALService

        DALService.InputData.DataRequirement = "GETTAXVERSION"

        DALService.ProcessData()

        With DALService.OutputData.DataTable
            For Each drComp In .Rows
                Try
                    ' If more than one version row comes back, the last row wins. A value above
                    ' 255 or a non-numeric value makes CByte throw. The error is logged, the loop
                    ' goes on, and CurrentVersionNo keeps its earlier value.
                    CurrentVersionNo = CByte(drComp("TaxVersionNo").ToString)
                    If drComp("Expires").ToString <> "" Then
                        dtVersionExpires = CDate(drComp("Expires").ToString)
                    Else
                        ' With no expiry stored, the version is treated as expiring one year from
                        ' now. That leaves the expiry month equal to the current month, so the
                        ' check further down picks CurrentVersionNo.
                        dtVersionExpires = DateAdd(DateInterval.Year, 1, Now())
                    End If
                Catch eErr
                    ExceptionLogger.LogException(eErr)
                End Try
            Next
        End With

        DALService = Nothing

        'Get the last tax year that the company was active
        Try
            ' Clears criteria left by earlier requests so that GetCompanyTaxYear runs without
            ' stale filters.
            m_DALService.InputData.CriteriaValues.Clear()

            blnOK = GetPMEntities("GetCompanyTaxYear", Nothing)

            If blnOK Then
                With m_DALService
                    ' Only the first row is read. An empty result makes Rows(0) throw, which falls
                    ' through to the date-based fallback in the Catch.
                    m_CompanyTaxYear = .OutputData.DataTable.Copy
                    'Grab the first Row
                    drComp = m_CompanyTaxYear.Rows(0)

                    'NOTE: -1 from TaxYear as a SP is in operation which adds 1 to the starting TaxYear
                    CurrentTaxYear = CInt(drComp("TaxYear")) - 1
                End With
            End If

        Catch eErr
            ' The fallback treats 6 April as the start of the tax year. On 5 April of year Y this
            ' gives Y-1; on 6 April of year Y it gives Y.
            CurrentTaxYear = Now.Year
            If Now.Month < 4 Or (Now.Month = 4 And Now.Day < 6) Then
                CurrentTaxYear = Now.Year - 1
            End If
        End Try

        ' Everything below, including all lookups and writes, shares this Try. An unexpected
        ' exception logs the error and returns False, and nothing after that point is written.
        Try
            Dim dtWComp As DataTable = New DataTable

            With dtWComp
                ' Column order matters. LoadDataRow fills columns by position from newCompRow, so
                ' index 0 goes to CurrentTaxYear and index 25 goes to AEThresholdOption.
                .Columns.Add("CurrentTaxYear", GetType(Short))
                .Columns.Add("CurrentTaxVersion", GetType(Byte))
                .Columns.Add("DSSFloppyDrive", GetType(String))
                .Columns.Add("PreferencesString", GetType(String))
                .Columns.Add("ReportOptionsString", GetType(String))
                .Columns.Add("DefaultHolidayPeriod", GetType(String))
                .Columns.Add("HolidayAccrualBasis", GetType(String))
                .Columns.Add("NoEmployees", GetType(Integer))
                .Columns.Add("NoEmployeesCurrent", GetType(Integer))
                .Columns.Add("UniqueTaxRef", GetType(String))
                .Columns.Add("StagingDate", GetType(Date))
                .Columns.Add("PostponeStagingType", GetType(Integer))
                .Columns.Add("PostponeStagingLength", GetType(Integer))
                .Columns.Add("PostponementType", GetType(Integer))
                .Columns.Add("PostponementLength", GetType(Integer))
                .Columns.Add("FundNo", GetType(Integer))
                .Columns.Add("NestEmpRefNum", GetType(String))
                .Columns.Add("EmploymentAllowance", GetType(Integer))
                .Columns.Add("MaxEmploymentAllowance", GetType(Decimal))
                .Columns.Add("ReEnrolmentDate", GetType(Date))
                .Columns.Add("PreviousReEnrolmentDate", GetType(Date))
                .Columns.Add("OEWarningType", GetType(Integer))
                .Columns.Add("OEWarningDays", GetType(Integer))
                .Columns.Add("ApprenticeshipLevy", GetType(Boolean))
                .Columns.Add("MaxApprenticeshipLevy", GetType(Decimal))
                .Columns.Add("AEThresholdOption", GetType(Integer))

                ' Always 1 here. It fills the last column of the row.
                Dim iAEThresholdOption As Integer = 1

                'check if new version deadline has passed 
                If Now > dtVersionExpires Then
                    ' Expired, or no version row read at all (dtVersionExpires then keeps the
                    ' default minimum date, and Now is later than it): version 1 is written.
                    PreviousVersionNo = 1
                Else
                    ' Not yet expired: only the month is compared, not the year. Example: expiry
                    ' in month 9 and today in month 3 gives 1. Today in month 10 with expiry in
                    ' month 9 of next year gives CurrentVersionNo.
                    If Now.Month < dtVersionExpires.Month Then
                        PreviousVersionNo = 1
                    Else
                        If Now.Month >= dtVersionExpires.Month Then
                            PreviousVersionNo = CurrentVersionNo
                        End If
                    End If
                End If

                'Check for SER Contingent Worker Status
                If m_CompanySERStatus = True Then
                    sReportOptions = "1000100001" & "05" & "0019" & "90" & "0010100000" & "00" & "1010000" & "D" & "0" 'Changed from "8" to "0" to accomodate Letters changes.
                Else
                    sReportOptions = "0000100001" & "05" & "0019" & "90" & "0010100000" & "00" & "1010000" & "D" & "0" 'Changed from "8" to "0" to accomodate Letters changes.
                End If

                ' Pension settings. With several rows, the last row's values win. With no rows,
                ' every pension value keeps its default: zero dates and zero numbers.
                blnOK = GetPMEntities("GetCompanyPension", Nothing)

                If blnOK Then
                    With m_DALService
                        If .OutputData.DataTable.Rows.Count > 0 Then
                            m_CompTable = .OutputData.DataTable.Copy
                            For Each drComp In m_CompTable.Rows
                                Try
                                    dtStagingDate = DataUtilities.GetSafeDateTime(drComp("WPRStagingDate"))
                                    dtReEnrolmentDate = DataUtilities.GetSafeDateTime(drComp("WPRReEnrolmentDate"))
                                    dtPreviousReEnrolmentDate = DataUtilities.GetSafeDateTime(drComp("WPRPreviousReEnrolmentDate"))
                                    iDeferPeriodType = DataUtilities.GetSafeInt(drComp("WPRDeferralPeriodType"))
                                    iDeferPeriodLength = DataUtilities.GetSafeInt(drComp("WPRDeferralPeriod"))
                                    iDeferPeriodEligibleType = DataUtilities.GetSafeInt(drComp("WPRDeferralPeriodEligibleType"))
                                    iDeferPeriodEligible = DataUtilities.GetSafeInt(drComp("WPRDeferralPeriodEligible"))
                                    iFundNo = DataUtilities.GetSafeInt(drComp("WPRPensionFundId"))
                                    ' A stored fund id of -1 is written as 0.
                                    If iFundNo = -1 Then
                                        iFundNo = 0
                                    End If
                                    sNestEmpRefNo = DataUtilities.GetSafeString(drComp("WPRNestEmployerRef")).Trim
                                    iNestPayFreq = DataUtilities.GetSafeInt(drComp("WPRNestPayFreq"))
                                    iOEWarningTypeDays = DataUtilities.GetSafeInt(drComp("OEReminderThreshold"))
                                    ' The warning flag follows the reminder threshold. Example: a
                                    ' threshold of 14 gives flag 1, while 0 or less gives flag 0.
                                    iOEWarning = CInt(IIf(iOEWarningTypeDays > 0, 1, 0))
                                Catch eErr
                                    ExceptionLogger.LogException(eErr)
                                    blnOK = False
                                End Try
                            Next
                        End If
                    End With
                End If

                blnOK = GetPMEntities("GetCompanyEmploymentAllowance", Nothing)

                If blnOK Then
                    With m_DALService
                        If .OutputData.DataTable.Rows.Count > 0 Then
                            m_CompTable = .OutputData.DataTable.Copy
                            For Each drComp In m_CompTable.Rows
                                Try
                                    iEmpAllowance = DataUtilities.GetSafeInt(drComp("EmploymentAllowance"))
                                    ' Remaps the stored flag: -1 becomes 0, 0 becomes 2, and 1
                                    ' stays 1. Any other value passes through unchanged.
                                    Select Case iEmpAllowance
                                        Case -1
                                            iEmpAllowance = 0
                                        Case 0
                                            iEmpAllowance = 2
                                        Case 1
                                            iEmpAllowance = 1
                                    End Select
                                Catch eErr
                                    ExceptionLogger.LogException(eErr)
                                    blnOK = False
                                End Try
                            Next
                        End If
                    End With
                End If

                ' One parameter list serves all four tax-year lookups below. Adding 1 undoes the
                ' -1 applied to CurrentTaxYear. Example: a stored TaxYear of Y gives
                ' CurrentTaxYear Y-1, and the lookups receive Y again.
                Dim alParams As ArrayList = New ArrayList
                alParams.Add(CurrentTaxYear + 1)

                blnOK = GetPMEntities("GetRemainingEmploymentAllowance", alParams)

                Dim dRemaining As Decimal = 0

                If blnOK Then
                    With m_DALService
                        If .OutputData.DataTable.Rows.Count > 0 Then
                            m_CompTable = .OutputData.DataTable.Copy
                            For Each drComp In m_CompTable.Rows
                                Try
                                    dRemaining = DataUtilities.GetSafeDecimal(drComp("Remaining"))
                                Catch eErr
                                    ExceptionLogger.LogException(eErr)
                                    blnOK = False
                                End Try
                            Next
                        End If
                    End With
                End If

                ' Each lookup's result replaces blnOK. The value finally returned depends on the
                ' last call, not on this one.
                blnOK = GetPMEntities("GetEmploymentAllowancePaid", alParams)

                Dim dAllowancePaid As Decimal = 0

                If blnOK Then
                    With m_DALService
                        If .OutputData.DataTable.Rows.Count > 0 Then
                            m_CompTable = .OutputData.DataTable.Copy
                            For Each drComp In m_CompTable.Rows
                                Try
                                    dAllowancePaid = DataUtilities.GetSafeDecimal(drComp("AllowancePaid"))
                                Catch eErr
                                    ExceptionLogger.LogException(eErr)
                                    blnOK = False
                                End Try
                            Next
                        End If
                    End With
                End If

                ' Example: 1500 paid and 3500 remaining give a MaxEmploymentAllowance of 5000. A
                ' failed or empty lookup contributes 0.
                m_EmploymentAllowancePaid = dAllowancePaid
                dEmpAllowanceAmount = dAllowancePaid + dRemaining

                blnOK = GetPMEntities("ApprenticeshipLevySetting", alParams)

                Dim blnApprenticeshipLevy As Boolean = False

                If blnOK Then
                    With m_DALService
                        If .OutputData.DataTable.Rows.Count > 0 Then
                            m_CompTable = .OutputData.DataTable.Copy
                            For Each drComp In m_CompTable.Rows
                                Try
                                    blnApprenticeshipLevy = DataUtilities.GetSafeBoolean(drComp("ApprenticeshipLevyIndicator"))
                                Catch eErr
                                    ExceptionLogger.LogException(eErr)
                                    blnOK = False
                                End Try
                            Next
                        End If
                    End With
                End If

                blnOK = GetPMEntities("ApprenticeshipLevyAllowance", alParams)

                ' This default is written as MaxApprenticeshipLevy whenever the allowance lookup
                ' fails or returns no rows.
                Dim dApprenticeshipLevy As Decimal = 0

                If blnOK Then
                    With m_DALService
                        If .OutputData.DataTable.Rows.Count > 0 Then
                            m_CompTable = .OutputData.DataTable.Copy
                            For Each drComp In m_CompTable.Rows
                                Try
                                    dApprenticeshipLevy = DataUtilities.GetSafeDecimal(drComp("ActualAllowance"))
                                Catch eErr
                                    ExceptionLogger.LogException(eErr)
                                    blnOK = False
                                End Try
                            Next
                        End If
                    End With
                End If

                ' 26 slots, indexes 0 to 25, one for each column added above. Each value goes to
                ' the column at the same position; for example, index 10 fills StagingDate and
                ' index 18 fills MaxEmploymentAllowance.
                Dim newCompRow(25) As Object

                newCompRow(0) = CurrentTaxYear
                newCompRow(1) = PreviousVersionNo
                newCompRow(2) = "A"
                newCompRow(3) = sReportOptions
                newCompRow(4) = strPreferencesString
                newCompRow(5) = "D"
                newCompRow(6) = "%"
                newCompRow(7) = iApprovalStatus
                newCompRow(8) = iAccReference
                newCompRow(9) = " "
                newCompRow(10) = dtStagingDate

                newCompRow(11) = iDeferPeriodType
                newCompRow(12) = iDeferPeriodLength
                'NEST-1076 - Set Enrolment Deferral and Eligible Temp Workers together
                newCompRow(13) = iDeferPeriodEligibleType
                newCompRow(14) = iDeferPeriodEligible

                newCompRow(15) = iFundNo
                newCompRow(16) = sNestEmpRefNo
                newCompRow(17) = iEmpAllowance
                newCompRow(18) = dEmpAllowanceAmount
                newCompRow(19) = dtReEnrolmentDate
                newCompRow(20) = dtPreviousReEnrolmentDate
                newCompRow(21) = iOEWarning
                newCompRow(22) = iOEWarningTypeDays
                newCompRow(23) = blnApprenticeshipLevy
                newCompRow(24) = dApprenticeshipLevy
                newCompRow(25) = iAEThresholdOption
                ' Passing True accepts the row, so it is stored as Unchanged rather than Added.
                .LoadDataRow(newCompRow, True)
            End With


            With m_DALService.InputData

                .DataTable = New DataTable
                ' The request gets a copy, so the DAL works on its own table, separate from
                ' dtWComp.
                .DataTable = dtWComp.Copy
                .DataRequirement = "WRITECOMPANY"
                .Company = m_Company

                ' Each row is sent separately through CurrentRow. A failing row is logged and sets
                ' False, but later rows are still tried.
                For Each drComp In .DataTable.Rows
                    Try
                        m_DALService.CurrentRow = drComp
                        m_DALService.ProcessData()
                    Catch eErr
                        ExceptionLogger.LogException(eErr)
                        blnOK = False
                    End Try
                Next

            End With


            'Write Employment Settings

            Dim dtSettings As DataTable = New DataTable

            With dtSettings
                .Columns.Add("Name", GetType(String))
                .Columns.Add("Value", GetType(String))

                Dim sFreq As String = ""

                ' Maps the stored code to the text written as NESTContPayFreq. Example: code 3
                ' gives "Fortnightly".
                Select Case iNestPayFreq
                    Case 1
                        sFreq = "Monthly"
                    Case 2
                        sFreq = "Weekly"
                    Case 3
                        sFreq = "Fortnightly"
                    Case 4
                        sFreq = "Four Weekly"
                    Case Else
                        ' For any other code, including the default 0 when no pension row was
                        ' read, the method returns at once with the current result. No settings
                        ' row is written.
                        Return blnOK
                End Select

                Dim vRow(1) As Object

                vRow(0) = "NESTContPayFreq"
                vRow(1) = sFreq
                .LoadDataRow(vRow, True)
            End With

            With m_DALService.InputData

                .DataTable = New DataTable
                .DataTable = dtSettings.Copy
                .DataRequirement = "WRITESETTINGS"
                .Company = m_Company

                For Each drComp In .DataTable.Rows
                    Try
                        m_DALService.CurrentRow = drComp
                        m_DALService.ProcessData()
                    Catch eErr
                        ExceptionLogger.LogException(eErr)
                        blnOK = False
                    End Try
                Next


            End With
        Catch eErr
            ExceptionLogger.LogException(eErr)
            blnOK = False
            Return blnOK
        End Try

        Return blnOK

    End Function

#End Region


    ''' <summary>
    ''' Sums the apprenticeship levy figures for m_TaxYear across every month row returned. Totals
    ''' are reset first, so repeated calls do not add up. If a conversion throws partway through,
    ''' the totals hold only the rows summed so far, and False is returned.
    ''' </summary>
    Private Function GetAppLevyValues() As Boolean
        Dim blnOK As Boolean = True

        Try

            m_PayBill = 0
            m_AppLevyAllow = 0
            m_AppLevyPaid = 0

            blnOK = GetPMEntities("ApprenticeshipLevyMonths", Nothing)

            If blnOK Then
                With m_DALService
                    Dim drLevy As DataRow
                    For Each drLevy In .OutputData.DataTable.Rows
                        ' Stored tax years run one ahead of m_TaxYear. Example: with m_TaxYear Y,
                        ' only rows stored as Y+1 count. Two such months with PayBill 1000 and
                        ' 2000 give m_PayBill 3000.
                        If DataUtilities.GetSafeInt(drLevy("TaxYear")) - 1 = m_TaxYear Then
                            m_PayBill += DataUtilities.GetSafeDecimal(drLevy("PayBill"))
                            m_AppLevyAllow += DataUtilities.GetSafeDecimal(drLevy("Allowance"))
                            m_AppLevyPaid += DataUtilities.GetSafeDecimal(drLevy("LevyPaid"))
                        End If
                    Next
                End With
            End If

        Catch eErr As Exception
            ExceptionLogger.LogException(eErr)
            blnOK = False
        End Try

        Return blnOK
    End Function

    ''' <summary>
    ''' Writes a single returns row for month 1 of m_TaxYear. It carries the levy totals gathered by
    ''' GetAppLevyValues and the allowance paid that WriteCompany recorded. Tax, NI and revenue are
    ''' written as zero, and EmployerNI takes whatever m_EmployersNIRunningTotal holds.
    ''' </summary>
    Private Function WriteCompanyReturns() As Boolean
        Dim blnOK As Boolean = True
        Dim drReturn As DataRow

        Try

            'Stamp the Employers Contribution and Tax for the Company for this Month / Year
            Dim dt As New DataTable

            ' Must run before the row is built, because it resets and refills m_PayBill,
            ' m_AppLevyAllow and m_AppLevyPaid, which the row reads.
            blnOK = GetAppLevyValues()

            With dt
                .Columns.Add("TaxYear", GetType(Integer))
                .Columns.Add("MonthNo", GetType(Integer))
                .Columns.Add("NetTax", GetType(Decimal))
                .Columns.Add("NetNIComb", GetType(Decimal))
                .Columns.Add("Revenue", GetType(Decimal))
                .Columns.Add("EmploymentAllowance", GetType(Decimal))
                .Columns.Add("PayBill", GetType(Decimal))
                .Columns.Add("ApprenticeshipLevyAllowance", GetType(Decimal))
                .Columns.Add("ApprenticeshipLevyPaid", GetType(Decimal))
                .Columns.Add("EmployerNI", GetType(Decimal))


                ' Clears criteria left by the levy lookup before the write request is set up.
                m_DALService.InputData.CriteriaValues.Clear()

                With m_DALService
                    ' Ten slots, matching the ten columns above by position.
                    Dim vRow(9) As Object

                    vRow(0) = m_TaxYear
                    vRow(1) = 1
                    vRow(2) = 0
                    vRow(3) = 0
                    vRow(4) = 0
                    vRow(5) = m_EmploymentAllowancePaid
                    vRow(6) = m_PayBill
                    vRow(7) = m_AppLevyAllow
                    vRow(8) = m_AppLevyPaid
                    vRow(9) = m_EmployersNIRunningTotal
                    dt.LoadDataRow(vRow, True)
                End With
            End With

            With m_DALService.InputData

                .DataTable = New DataTable
                .DataTable = dt.Copy
                .DataRequirement = "WRITECOMPANYRETURNS"
                .Company = m_Company

                ' Same per-row write pattern as the company write. A failing row is logged and the
                ' result becomes False.
                For Each drReturn In .DataTable.Rows
                    Try
                        m_DALService.CurrentRow = drReturn
                        m_DALService.ProcessData()
                    Catch eErr As Exception
                        ExceptionLogger.LogException(eErr)
                        blnOK = False
                    End Try
                Next

            End With

        Catch eErr As Exception
            ExceptionLogger.LogException(eErr)
            blnOK = False
            Return blnOK
        End Try

        Return blnOK
    End Function

#End Region

End Class
