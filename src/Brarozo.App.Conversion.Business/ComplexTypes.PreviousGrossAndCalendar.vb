Imports Brarozo.App.Conversion.Common
Imports Brarozo.App.Conversion.DAL

Partial Public Class ComplexTypes
    Implements IFlow


#Region " Private Members "

#End Region

#Region " Main Processing Functions "

    ''' <summary>
    ''' Builds eight SSP gross rows per employee, stepping back one pay block at a time from the
    ''' last taxed period, then writes every row through the DAL. It returns False if any step
    ''' logged an error, but carries on after each one.
    ''' </summary>
    Private Function WritePreviousGross() As Boolean

        Dim rowEmpNo As DataRow
        Dim strEmpNo As String
        Dim intEmpNo As Integer
        Dim intPreviousYear As Integer
        Dim strPayFreq As String
        Dim intPeriods As Integer = 0
        Dim intLastTaxPeriod As Integer = 0
        Dim intPeriodToStart As Integer = 0
        Dim strTempYear As String = ""
        Dim strMaxPeriod As String = ""
        Dim strPeriod As String = ""
        Dim intPeriodFix As Integer = 0
        Dim intCurrentPeriod As Integer = 0
        Dim intEndPeriod As Integer = 0
        Dim arlWeeklyGross As ArrayList
        Dim intLastPeriod As Integer
        Dim dtSSPGross As DataTable

        Dim blnPreviousGross As Boolean = True
        Dim rowInputData As InputData
        Dim blnWeeklyPay As Boolean = False

        arlWeeklyGross = New ArrayList
        dtSSPGross = New DataTable

        Try
            ' Columns are in the order LoadDataRow fills them below: employee, period, end and
            ' start of the block, gross, and the weekly flag.
            With dtSSPGross
                .Columns.Add("EmployeeNo", GetType(Integer))
                .Columns.Add("PeriodNo", GetType(Integer))
                .Columns.Add("PaidUpTo", GetType(Integer))
                .Columns.Add("LastPaid", GetType(Integer))
                .Columns.Add("SSPGross", GetType(Decimal))
                .Columns.Add("WeeklyPay", GetType(Boolean))
                .Rows.Clear()
            End With
            For Each objEmp As DictionaryEntry In EmployeesTable
                Try
                    arlWeeklyGross.Clear()
                    ' GrPay01 is the most recent gross and pairs with the first period written in
                    ' the loop; a blank or non-numeric value throws and is caught below.
                    arlWeeklyGross.Add(CDec(CType(objEmp.Value, DataRow).Item("GrPay01").ToString()))
                    arlWeeklyGross.Add(CDec(CType(objEmp.Value, DataRow).Item("GrPay02").ToString()))
                    arlWeeklyGross.Add(CDec(CType(objEmp.Value, DataRow).Item("GrPay03").ToString()))
                    arlWeeklyGross.Add(CDec(CType(objEmp.Value, DataRow).Item("GrPay04").ToString()))
                    arlWeeklyGross.Add(CDec(CType(objEmp.Value, DataRow).Item("GrPay05").ToString()))
                    arlWeeklyGross.Add(CDec(CType(objEmp.Value, DataRow).Item("GrPay06").ToString()))
                    arlWeeklyGross.Add(CDec(CType(objEmp.Value, DataRow).Item("GrPay07").ToString()))
                    arlWeeklyGross.Add(CDec(CType(objEmp.Value, DataRow).Item("GrPay08").ToString()))

                    strPayFreq = CType(objEmp.Value, DataRow).Item("PayFreq").ToString.ToUpper
                    Select Case strPayFreq
                        Case "M"
                            blnWeeklyPay = False
                            intPeriods = 1
                        Case "W"
                            blnWeeklyPay = True
                            intPeriods = 1
                        ' Two- and four-weekly pay count as weekly and step back 2 or 4 weeks per
                        ' period. Any other code leaves both values as they were set for the
                        ' previous employee.
                        Case "2", "4"
                            blnWeeklyPay = True
                            intPeriods = CInt(strPayFreq)
                    End Select
                    ' Adds one block so that the first step back in the loop lands on LastTax
                    ' itself.
                    intLastTaxPeriod = CInt(CType(objEmp.Value, DataRow).Item("LastTax").ToString) + intPeriods
                    ' The year before, used for periods that wrap back past period 1.
                    intPreviousYear = m_TaxYear - 1
                    ' this for monthly we need to convert the numbers to YYYY1MM
                    If strPayFreq = "M" Then
                        strTempYear = m_TaxYear.ToString & "1" & intLastTaxPeriod.ToString("00")
                    Else
                        strTempYear = m_TaxYear.ToString & "0" & intLastTaxPeriod.ToString("00")
                    End If
                Catch ex As Exception
                    ExceptionHandler.ExceptionLogger.LogException(ex)
                    blnPreviousGross = False
                    Continue For
                End Try
                intLastPeriod = CInt(strTempYear)
                intCurrentPeriod = 1

                Do Until intCurrentPeriod > 8
                    Try
                        ' Characters 5 and 6 are the two-digit period, e.g. "06" from 2015106,
                        ' which holds only while the year has four digits.
                        intPeriodFix = CInt(intLastPeriod.ToString.Substring(5, 2))
                        intPeriodFix = intPeriodFix - intPeriods
                        ' Wrapping back past period 1 moves into the previous year. For example,
                        ' four-weekly 2015004 steps to 0, which becomes 52 and 2014052, and
                        ' 2015002 steps to -2, which becomes 50; the next pass reads 52 from
                        ' 2014052 and gives 2014048.
                        If intPeriodFix < 1 Then
                            If strPayFreq = "M" Then
                                intPeriodFix = 12 + intPeriodFix
                                strPeriod = (intPreviousYear.ToString & "1" & intPeriodFix.ToString)
                            Else
                                intPeriodFix = 52 + intPeriodFix
                                strPeriod = (intPreviousYear.ToString & "0" & intPeriodFix.ToString)
                            End If
                            intLastPeriod = CInt(strPeriod)
                        Else
                            ' Within the year, subtracting the block from the whole number lowers
                            ' only the period digits, e.g. 2015106 becomes 2015105.
                            intLastPeriod = intLastPeriod - intPeriods
                        End If
                        intEndPeriod = intLastPeriod
                        ' LastPaid is one further block back, e.g. 2015104 when PeriodNo is
                        ' 2015105, wrapping into the previous year as above, e.g. 2014112 when
                        ' PeriodNo is 2015101.
                        intPeriodToStart = CInt(intLastPeriod - intPeriods)
                        If intPeriodFix - intPeriods < 1 Then intPeriodToStart = intPeriodToStart - 1000 + If(strPayFreq = "M", 12, 52)
                        strEmpNo = CType(objEmp.Value, DataRow).Item("EmpNo").ToString
                        ' An employee missing from m_EmployeeIDs gives Nothing here, so the next
                        ' line throws and only this period is skipped.
                        rowEmpNo = m_EmployeeIDs.Rows.Find(strEmpNo.Trim)
                        intEmpNo = CInt(Val(rowEmpNo.Item("EmployeeNo").ToString()))
                        ' Passing True accepts the row at once, so it is not left pending as an
                        ' added change.
                        dtSSPGross.LoadDataRow(New Object() {intEmpNo, intLastPeriod, intEndPeriod, intPeriodToStart, arlWeeklyGross(intCurrentPeriod - 1), blnWeeklyPay}, True)
                    Catch ex As Exception
                        ExceptionHandler.ExceptionLogger.LogException(ex)
                        blnPreviousGross = False
                    End Try
                    intCurrentPeriod = intCurrentPeriod + 1
                Loop
            Next
            ' The table is copied into the service's InputData and each row is sent on its own,
            ' with the same InputData reused for every call.
            rowInputData = m_DALService.InputData
            rowInputData.DataTable = New DataTable
            rowInputData.DataTable = dtSSPGross.Copy()
            rowInputData.DataRequirement = "WRITESSPGROSS"
            rowInputData.Company = m_Company
            ' A failing row is logged and flagged, but the remaining rows are still written.
            For Each drInputData As DataRow In rowInputData.DataTable.Rows
                Try
                    m_DALService.CurrentRow = drInputData
                    m_DALService.ProcessData()
                Catch ex As Exception
                    ExceptionHandler.ExceptionLogger.LogException(ex)
                    blnPreviousGross = False
                End Try
            Next
            rowInputData = Nothing
        Catch ex As Exception
            ExceptionHandler.ExceptionLogger.LogException(ex)
            blnPreviousGross = False
        End Try
        Return blnPreviousGross
    End Function

    ''' <summary>
    ''' Reads the tax year, the calendar info and the pay calendar in that order, since the later
    ''' filters need m_TaxYear. It then finds where each frequency stopped and writes every period
    ''' of the current tax year through the DAL.
    ''' </summary>
    Private Function WritePayrollCalendar() As Boolean

        Dim intMaxPeriod As Integer
        Dim intMonthEndNo As Integer
        Dim rowTempRow() As Object
        Dim rowTemp As DataRow
        Dim drEmployees() As DataRow
        Dim blnWritePayrollCalendar As Boolean = True
        Dim intStartPeriod As Integer

        ' Starts empty, so the write loop has nothing to send when the pay calendar is not read.
        rowTempRow = New Object() {}

        Try

            blnWritePayrollCalendar = GetPMEntities("GetCompanyTaxYear", Nothing)
            If blnWritePayrollCalendar Then
                With m_DALService
                    'Collect taxyear
                    m_CompanyTaxYear = .OutputData.DataTable.Copy()
                    rowTemp = m_CompanyTaxYear.Rows(0)
                    ' Only row 0 is used. A TaxYear of 2016 gives 2015 here, and the filters below
                    ' then look for 2016; a False result leaves m_TaxYear as it was.
                    m_TaxYear = (CInt(rowTemp.Item("TaxYear"))) - 1
                End With
            End If
        Catch ex As Exception
            ' If the lookup throws, the tax year is taken from today, with the UK year starting on
            ' 6 April: 5 April 2016 gives 2015 and 6 April 2016 gives 2016.
            m_TaxYear = Now.Year
            If (Now.Month < 4) Or ((Now.Month = 4) And (Now.Day < 6)) Then
                m_TaxYear = Now.Year - 1
            End If
        End Try


        Try

            blnWritePayrollCalendar = GetPMEntities("GetCalendarInfo", Nothing)
            If blnWritePayrollCalendar Then
                With m_DALService
                    m_PayCalendarInfo = .OutputData.DataTable.Copy()
                    drEmployees = m_PayCalendarInfo.Select("TaxYear = " & (m_TaxYear + 1))
                    If drEmployees.Length > 0 Then
                        m_CalendarInfo = CInt(drEmployees(0)("MonthlyType"))
                    End If
                End With
            End If
        Catch ex As Exception
            ' The flags from this fetch and the one above are always replaced by the result of the
            ' pay-calendar fetch below.
            blnWritePayrollCalendar = True
        End Try


        Try

            blnWritePayrollCalendar = GetPMEntities("GetPayCalendar", Nothing)
            If blnWritePayrollCalendar Then
                With m_DALService
                    m_PayCalendarTable = .OutputData.DataTable.Copy()

                    ' Sorting by TaxPeriodStart makes row 0 the earliest uncalculated period of
                    ' the year, the one after payroll stopped.
                    drEmployees = m_PayCalendarTable.Select("PayFrequency = 'M'" & " AND " & "TaxYear = " & (m_TaxYear + 1) & " AND " & "Calculated = False", "TaxPeriodStart ASC")
                    If drEmployees.Length > 0 Then
                        m_LastMonthlyDate = CDate(drEmployees(0).Item("PeriodEnd")).ToString.Replace(" 00:00:00", "")
                        ' PayPeriod minus 1 is the last calculated period: monthly PayPeriod 7 in
                        ' TaxYear 2016 gives 2015106.
                        intStartPeriod = CInt(drEmployees(0)("PayPeriod")) - 1
                        m_lastPayMonth = ((CInt(drEmployees(0)("TaxYear")) - 1).ToString & "1" & intStartPeriod.ToString("00"))
                    End If

                    drEmployees = m_PayCalendarTable.Select("PayFrequency = 'W'" & " AND " & "TaxYear = " & (m_TaxYear + 1) & " AND " & "Calculated = False", "TaxPeriodStart ASC")
                    If drEmployees.Length > 0 Then
                        m_LastWeeklyDate = CDate(drEmployees(0).Item("PeriodEnd")).ToString.Replace(" 00:00:00", "")
                        intStartPeriod = CInt(drEmployees(0)("PayPeriod")) - 1
                        m_lastPayWeek = ((CInt(drEmployees(0)("TaxYear")) - 1).ToString & "0" & intStartPeriod.ToString("00"))
                    End If

                    drEmployees = m_PayCalendarTable.Select("PayFrequency = '2'" & " AND " & "TaxYear = " & (m_TaxYear + 1) & " AND " & "Calculated = False", "TaxPeriodStart ASC")
                    If drEmployees.Length > 0 Then
                        m_Last2WeeklyDate = CDate(drEmployees(0).Item("PeriodEnd")).ToString.Replace(" 00:00:00", "")
                        intStartPeriod = CInt(drEmployees(0)("PayPeriod")) - 1
                        ' This block and the four-weekly one overwrite m_lastPayWeek, so when
                        ' several weekly-based frequencies exist the last one present is kept.
                        m_lastPayWeek = ((CInt(drEmployees(0)("TaxYear")) - 1).ToString & "0" & intStartPeriod.ToString("00"))
                    End If

                    drEmployees = m_PayCalendarTable.Select("PayFrequency = '4'" & " AND " & "TaxYear = " & (m_TaxYear + 1) & " AND " & "Calculated = False", "TaxPeriodStart ASC")
                    If drEmployees.Length > 0 Then
                        m_last4WeeklyDate = CDate(drEmployees(0).Item("PeriodEnd")).ToString.Replace(" 00:00:00", "")
                        intStartPeriod = CInt(drEmployees(0)("PayPeriod")) - 1
                        m_lastPayWeek = ((CInt(drEmployees(0)("TaxYear")) - 1).ToString & "0" & intStartPeriod.ToString("00"))
                    End If

                    ' Takes every frequency's periods for the year, whether calculated or not.
                    rowTempRow = m_PayCalendarTable.Select("TaxYear = " & (m_TaxYear + 1), "TaxPeriodStart ASC")
                End With
            End If
        Catch ex As Exception
            ExceptionHandler.ExceptionLogger.LogException(ex)
            blnWritePayrollCalendar = False
        End Try

        ' Each frequency counts only when some employee is paid at it.
        If m_LastMonthlyDate <> "01/01/0001" Then
            drEmployees = m_EmployeeImportTable.Select("PayFreq = 'M'")
            If drEmployees.Length > 0 Then
                m_lastMonthEndNo = GetMonthEndMonthNumberUsingPayDate(CDate(m_LastMonthlyDate))
            End If
        End If

        If m_LastWeeklyDate <> "01/01/0001" Then
            drEmployees = m_EmployeeImportTable.Select("PayFreq = 'W'")
            If drEmployees.Length > 0 Then
                intMonthEndNo = GetMonthEndMonthNumberUsingPayDate(CDate(m_LastWeeklyDate))
                ' Keeps the smallest month number, treating 0 as not yet set: monthly 7 and weekly
                ' 6 give 6.
                If intMonthEndNo < m_lastMonthEndNo Or m_lastMonthEndNo = 0 Then
                    m_lastMonthEndNo = intMonthEndNo
                End If
            End If
        End If

        If m_Last2WeeklyDate <> "01/01/0001" Then
            drEmployees = m_EmployeeImportTable.Select("PayFreq = '2'")
            If drEmployees.Length > 0 Then
                intMonthEndNo = GetMonthEndMonthNumberUsingPayDate(CDate(m_Last2WeeklyDate))
                If intMonthEndNo < m_lastMonthEndNo Or m_lastMonthEndNo = 0 Then
                    m_lastMonthEndNo = intMonthEndNo
                End If
            End If
        End If

        If m_last4WeeklyDate <> "01/01/0001" Then
            drEmployees = m_EmployeeImportTable.Select("PayFreq = '4'")
            If drEmployees.Length > 0 Then
                intMonthEndNo = GetMonthEndMonthNumberUsingPayDate(CDate(m_last4WeeklyDate))
                If intMonthEndNo < m_lastMonthEndNo Or m_lastMonthEndNo = 0 Then
                    m_lastMonthEndNo = intMonthEndNo
                End If
            End If
        End If

        'do main loop here
        Dim rowInputData As InputData
        Dim drInputData As DataRow
        Dim dtTempTable As DataTable

        Try


            dtTempTable = New DataTable


            With dtTempTable
                .Columns.Add("PayFrequency", GetType(String))
                .Columns.Add("PayPeriod", GetType(Integer))
                .Columns.Add("StartDate", GetType(Date))
                .Columns.Add("EndDate", GetType(Date))
                .Columns.Add("TaxYear", GetType(String))
                .Rows.Clear()
            End With


            For Each rowTemp In rowTempRow
                Try
                    intMaxPeriod = CInt(rowTemp.Item("PayPeriod"))
                    ' TaxYear is written as m_TaxYear, one less than the calendar TaxYear that was
                    ' used to select these rows.
                    dtTempTable.LoadDataRow(New Object() {rowTemp.Item("PayFrequency"), intMaxPeriod, CDate(rowTemp.Item("TaxPeriodStart")), CDate(rowTemp.Item("TaxPeriodEnd")), m_TaxYear}, True)
                Catch ex As Exception
                    ExceptionHandler.ExceptionLogger.LogException(ex)
                    blnWritePayrollCalendar = False
                End Try
            Next

            rowInputData = m_DALService.InputData
            rowInputData.DataTable = New DataTable
            rowInputData.DataTable = dtTempTable.Copy()
            rowInputData.DataRequirement = "WritePayCalendar"
            rowInputData.Company = m_Company

            ' Rows are sent one by one; a failure is logged and flagged without stopping the rest.
            For Each drInputData In rowInputData.DataTable.Rows
                Try
                    m_DALService.CurrentRow = drInputData
                    m_DALService.ProcessData()
                Catch ex As Exception
                    ExceptionHandler.ExceptionLogger.LogException(ex)
                    blnWritePayrollCalendar = False
                End Try
            Next

            rowInputData = Nothing


        Catch ex As Exception
            ExceptionHandler.ExceptionLogger.LogException(ex)
            blnWritePayrollCalendar = False
        End Try


        ' False if the pay-calendar fetch failed or any later step logged an error; failures of
        ' the first two fetches do not show here.
        Return blnWritePayrollCalendar


    End Function


#End Region

End Class
