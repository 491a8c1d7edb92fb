Imports Brarozo.App.Conversion.DAL

Partial Public Class ComplexTypes
    Implements IFlow

    Private Function WriteStatutoryPaymentsTables() As Boolean
        Dim Result As Boolean = True
        Dim AllCounted As Boolean = True
        Dim outputPMPeriods As New DataTable
        Dim outputPMAbsences As New DataTable
        Dim paymentInfo As New DataTable

        Dim EmployeeNo As Integer = 0
        Dim EmployeeID As String = ""
        Dim rowEmployeeID As DataRow
        Dim row As DataRow

        Try
            ' The column order here must match the value arrays passed to LoadDataRow further
            ' down, which fill columns by position. In those arrays, ArrivalDate goes to
            ' SPChildsDoB, HighValue to SMPCalculatedValue, ANDate to SMPEWC, MPPDateFrom to
            ' SPMPPStartDate and MPPDateTo to SPReturnDate.
            With outputPMPeriods
                .Columns.Add("EmployeeNo", GetType(Integer))
                .Columns.Add("StatutoryType", GetType(Integer))
                .Columns.Add("LastSMPHighWeeks", GetType(Integer))
                .Columns.Add("LastSMPTotalWeeks", GetType(Integer))
                .Columns.Add("SPChildsDoB", GetType(Date))
                .Columns.Add("SMPCalculatedValue", GetType(Decimal))
                .Columns.Add("SMPEWC", GetType(Date))
                .Columns.Add("SMPStartDate", GetType(Date))
                .Columns.Add("SMPAveragePay", GetType(Decimal))
                .Columns.Add("SMPMaxPeriods", GetType(Int16))
                .Columns.Add("InitialSMPWeeksPaid", GetType(Integer))
                .Columns.Add("SPMPPStartDate", GetType(Date))
                .Columns.Add("SPReturnDate", GetType(Date))
                .Columns.Add("SPWeeksTaken", GetType(Int16))
                .Columns.Add("SPDeceased", GetType(Boolean))
                .Columns.Add("SPKITDays", GetType(Int16))
            End With
            ' Copy gives each fetched result its own table, independent of whatever OutputData
            ' holds after the next call.
            Result = GetPMEntities("GetPMAbsences", Nothing)
            If Result Then
                outputPMAbsences = m_DALService.OutputData.DataTable.Copy
                ' now the payments
                Result = GetPMEntities("GetPMAbsencePayments", Nothing)
                If Result Then paymentInfo = m_DALService.OutputData.DataTable.Copy
            End If
            If Result Then
                'Now add a row for each statutory payment
                Dim HighValue As Decimal = 0
                Dim NoHighPaid As Integer = 0
                Dim NoLowPaid As Integer = 0
                Dim StatutoryType As Integer = 0

                Dim weeksToMatch As Integer = 0

                Dim NoWeeks As Int16 = 0
                Dim MPPDateFrom As Date
                Dim MPPDateTo As Date
                Dim InitialSMPWeeksPaid As Integer
                Dim SPStartDate As Date
                Dim ArrivalDate As Date
                Dim ANDate As Date
                Dim SMPAveragePay As Decimal
                Dim startWeek As Integer

                ' One output row per absence, written only when at least one of its payment
                ' periods is still unpaid.
                For Each row In outputPMAbsences.Rows
                    ' startWeek is borrowed here to hold the parsed absence type; it is reassigned
                    ' later for non-neonatal rows. If Type does not parse or matches no case,
                    ' StatutoryType and NoWeeks keep the values from the previous row.
                    If Integer.TryParse(Convert.ToString(row.Item("Type")), startWeek) Then
                        Select Case startWeek
                            Case 1 ' Adoption
                                StatutoryType = 2
                                NoWeeks = 39
                            Case 2 ' Maternity
                                StatutoryType = 1
                                NoWeeks = 39
                            Case 3 ' Paternity
                                StatutoryType = 4
                                NoWeeks = 2
                            Case 4 ' Shared Parental
                                StatutoryType = 3
                                NoWeeks = 2
                            Case 6 ' Neonatal Leave
                                StatutoryType = 6
                            Case 7 ' Neonatal Pay
                                StatutoryType = 5
                        End Select
                    End If

                    ' An empty or null field (DBNull.ToString gives an empty string) falls back to
                    ' the date 01/01/0001.
                    If row.Item("DateFrom").ToString > "" Then
                        SPStartDate = CDate(row.Item("DateFrom").ToString)
                    Else
                        SPStartDate = CDate("01/01/0001")
                    End If
                    If row.Item("ActualArrivalDate").ToString > "" Then
                        ArrivalDate = CDate(row.Item("ActualArrivalDate").ToString)
                    Else
                        ArrivalDate = CDate("01/01/0001")
                    End If
                    If row.Item("ArrivalDate").ToString > "" Then
                        ANDate = CDate(row.Item("ArrivalDate").ToString)
                        ' Neonatal pay dates are moved back to the previous Sunday, e.g. a
                        ' Wednesday steps back three days; a Sunday is left as it is.
                        If StatutoryType = 5 Then ' Neonatal Pay
                            'snap to the start of a Statutory week
                            If ANDate.DayOfWeek <> DayOfWeek.Sunday Then
                                Do
                                    ANDate = ANDate.AddDays(-1)
                                Loop Until ANDate.DayOfWeek = DayOfWeek.Sunday
                            End If
                        End If
                    Else
                        ANDate = CDate("01/01/0001")
                    End If
                    If row.Item("MPPDateFrom").ToString > "" Then
                        MPPDateFrom = CDate(row.Item("MPPDateFrom").ToString)
                    Else
                        MPPDateFrom = CDate("01/01/0001")
                    End If
                    If row.Item("MPPDateTo").ToString > "" Then
                        MPPDateTo = CDate(row.Item("MPPDateTo").ToString)
                    Else
                        MPPDateTo = CDate("01/01/0001")
                    End If
                    ' Null average pay is stored as zero rather than left as DBNull.
                    If IsDBNull(row.Item("AverageWeeklyGrossPay")) Then
                        SMPAveragePay = 0
                    Else
                        SMPAveragePay = CDec(row.Item("AverageWeeklyGrossPay"))
                    End If
                    ' An absence whose payments cannot be counted is skipped and clears
                    ' AllCounted, so the others are still saved and the method returns False.
                    ' weeksToMatch receives the number of unpaid periods.
                    If Not FindSPNoWeeks(paymentInfo, CInt(row.Item("ID")), NoHighPaid, NoLowPaid, weeksToMatch, HighValue) Then
                        AllCounted = False
                    ElseIf weeksToMatch > 0 Then
                        'At this stage we need to work out what is left and only charge that
                        EmployeeID = row.Item("EmployeeID").ToString
                        ' Find returns Nothing for an unknown ID, so the next line throws. The
                        ' outer Catch then ends the whole run with False, skipping the save.
                        rowEmployeeID = m_EmployeeIDs.Rows.Find(EmployeeID.Trim)
                        EmployeeNo = CInt(Val(rowEmployeeID.Item("EmployeeNo").ToString))
                        ' For neonatal types the count of paid periods fills both
                        ' LastSMPTotalWeeks and InitialSMPWeeksPaid, LastSMPHighWeeks is zero, and
                        ' SMPMaxPeriods comes from ASPPWeeks. The MPP weeks, still-born flag and
                        ' KIT days are copied from the absence row.
                        If StatutoryType = 5 Or StatutoryType = 6 Then
                            InitialSMPWeeksPaid = NoHighPaid
                            NoHighPaid = 0
                            NoLowPaid = 0
                            NoWeeks = CShort(row.Item("ASPPWeeks").ToString)
                            outputPMPeriods.LoadDataRow(New Object() {EmployeeNo, CByte(StatutoryType),
                                                                    CByte(NoHighPaid), CByte(InitialSMPWeeksPaid), ArrivalDate,
                                                                    HighValue, ANDate, SPStartDate, SMPAveragePay, NoWeeks,
                                                                    CByte(InitialSMPWeeksPaid), MPPDateFrom, MPPDateTo,
                                                                    CInt(row.Item("MPPWeeks").ToString), CBool(row.Item("MPPStillBorn")),
                                                                    CInt(row.Item("KITDays").ToString)}, True)
                        Else

                            ' startWeek is the number of weeks already used out of the
                            ' entitlement. For example, maternity has 39 weeks, so with 10 unpaid
                            ' periods left it is 29; it is floored at zero when more periods
                            ' remain than NoWeeks.
                            startWeek = NoWeeks - weeksToMatch
                            If startWeek < 0 Then startWeek = 0
                            ' At most six paid periods count as high-rate; the surplus moves to
                            ' the low count. For example, 8 high and 2 low becomes 6 high and 4
                            ' low, so the total of 10 is unchanged.
                            If NoHighPaid > 6 Then
                                NoLowPaid += (NoHighPaid - 6)
                                NoHighPaid = 6
                            End If
                            outputPMPeriods.LoadDataRow(New Object() {EmployeeNo, CByte(StatutoryType),
                                                                    CByte(NoHighPaid), CByte(NoHighPaid + NoLowPaid), ArrivalDate,
                                                                    HighValue, ANDate, SPStartDate, SMPAveragePay, NoWeeks,
                                                                    CByte(startWeek), MPPDateFrom, MPPDateTo, 0, False, 0}, True)
                        End If
                    End If
                Next
                'Save
                If Result Then
                    With m_DALService.InputData
                        ' Employee numbers are collected in row order before the EmployeeNo column
                        ' is removed, so EmployeeList(iEmp) matches data row iEmp in the loop
                        ' below.
                        Dim EmployeeList As New ArrayList
                        Try
                            .DataTable = New DataTable
                            ' The first assignment is replaced at once by the copy; the data layer
                            ' works on a copy, not on outputPMPeriods itself.
                            .DataTable = outputPMPeriods.Copy
                            .DataRequirement = "WRITEEMPLOYEESbyID"
                            .Company = m_Company 'Database
                            Dim iEmp As Int32
                            For iEmp = 0 To .DataTable.Rows.Count - 1
                                EmployeeList.Add(.DataTable.Rows(iEmp).Item("EmployeeNo"))
                            Next iEmp
                        Catch ex As Exception
                            ExceptionHandler.ExceptionLogger.LogException(ex)
                            Result = False
                        End Try


                        ' The employee number travels as the row's criteria value instead of as a
                        ' column.
                        .DataTable.Columns.Remove("EmployeeNo")
                        ' Each row is saved separately with WRITEEMPLOYEESbyID. A failing row is
                        ' logged and sets Result to False, but the loop goes on to the remaining
                        ' rows.
                        For iEmp As Int32 = 0 To .DataTable.Rows.Count - 1
                            Try
                                m_DALService.CurrentRow = .DataTable.Rows(iEmp)

                                With m_DALService.InputData
                                    ' The criteria list is reused across rows, so it is cleared
                                    ' each time and holds only the current employee number.
                                    If .CriteriaValues Is Nothing Then
                                        .CriteriaValues = New ArrayList
                                    Else
                                        .CriteriaValues.Clear()
                                    End If
                                    .CriteriaValues.Add(EmployeeList(iEmp).ToString)
                                End With

                                m_DALService.ProcessData()

                            Catch ex As Exception
                                ExceptionHandler.ExceptionLogger.LogException(ex)
                                Result = False
                            End Try
                        Next iEmp
                    End With
                End If
            End If
        Catch ex As Exception
            ExceptionHandler.ExceptionLogger.LogException(ex)
            Result = False
        End Try

        Return Result AndAlso AllCounted
    End Function

    ''' <summary>
    ''' Counts the payment rows whose AbsenceID matches the absence. Paid rows are split into high
    ''' and low by comparison with the highest ToPay seen so far; unpaid rows go to NoLeft. All
    ''' ByRef outputs are reset first, so a table with no matching rows gives zeros and True.
    ''' </summary>
    Private Function FindSPNoWeeks(ByVal PMTable As DataTable, ByVal AbsenceID As Integer, _
                                   ByRef NoHighPaid As Integer, ByRef NoLowPaid As Integer, _
                                   ByRef NoLeft As Integer, ByRef HighValue As Decimal _
                                   ) As Boolean
        Try
            With PMTable
                NoHighPaid = 0
                NoLowPaid = 0
                NoLeft = 0
                HighValue = 0
                ' Rows are compared with the running maximum, so order matters. ToPay 200, 200,
                ' 150 (all paid) and 150 (unpaid) gives HighValue 200, two high, one low and one
                ' left. With 150 first and then 200, both paid rows count as high.
                For Each PMRow As DataRow In PMTable.Rows
                    If CInt(PMRow.Item("AbsenceID")) = AbsenceID Then
                        Dim CheckValue As Decimal = CDec(PMRow.Item("ToPay"))
                        'not quite true but there are conditions under which the high paid period is not necessarily the highest
                        If HighValue < CheckValue Then HighValue = CheckValue
                        If CBool(PMRow.Item("PeriodPaid")) Then
                            If HighValue <= CheckValue Then
                                NoHighPaid += 1
                            Else
                                NoLowPaid += 1
                            End If
                        Else
                            'Left to run
                            NoLeft += 1
                        End If

                    End If
                Next
            End With

            ' False only when a row fails to convert, for example a null ToPay or PeriodPaid.
            Return True
        Catch ex As Exception
            ExceptionHandler.ExceptionLogger.LogException(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The first call creates the list. A code not yet in the list is recorded and gives False; a
    ''' code recorded before gives True.
    ''' </summary>
    Private Function PayCodeExists(ByVal payCode As Integer) As Boolean

        Try
            If m_PayCodes Is Nothing Then
                m_PayCodes = New SortedList()
                m_PayCodes.Add(payCode, payCode)
                Return False
            End If
            If m_PayCodes.ContainsKey(payCode) Then
                Return True
            Else
                m_PayCodes.Add(payCode, payCode)
                Return False
            End If
        Catch ex As Exception
            ExceptionHandler.ExceptionLogger.LogException(ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Tries the taxable pension death benefit adjustment first and falls back to the non-taxable
    ''' one. It returns Nothing when the employee has neither.
    ''' </summary>
    Private Function AddPenDeathBenefitEmployeeAdjustment(ByVal EmployeeNo As Integer, ByVal PayAmount As Decimal) As Object()
        Dim Adj As Object() = Nothing

        Try
            Adj = AddEmployeeAdjustment(CompanyAdjustments.TaxablePenDeathBenefitKey, EmployeeNo, PayAmount)
            If Adj Is Nothing Then
                Adj = AddEmployeeAdjustment(CompanyAdjustments.NonTaxablePenDeathBenefitKey, EmployeeNo, PayAmount)
            End If
        Catch ex As Exception
            Throw ex
        End Try

        Return Adj
    End Function

    ''' <summary>
    ''' Same taxable-then-non-taxable fallback as above, for flexibly accessed pension rights.
    ''' </summary>
    Private Function AddFlexAccessingPensionEmployeeAdjustment(ByVal EmployeeNo As Integer, ByVal PayAmount As Decimal) As Object()
        Dim Adj As Object() = Nothing

        Try
            Adj = AddEmployeeAdjustment(CompanyAdjustments.TaxableFlexAccessingPensionRightsKey, EmployeeNo, PayAmount)
            If Adj Is Nothing Then
                Adj = AddEmployeeAdjustment(CompanyAdjustments.NonTaxableFlexAccessingPensionRightsKey, EmployeeNo, PayAmount)
            End If
        Catch ex As Exception
            Throw ex
        End Try

        Return Adj
    End Function

    ''' <summary>
    ''' Same taxable-then-non-taxable fallback, for serious ill-health lump sums.
    ''' </summary>
    Private Function AddSeriousIllHealthLumpSumEmployeeAdjustment(ByVal EmployeeNo As Integer, ByVal PayAmount As Decimal) As Object()
        Dim Adj As Object() = Nothing

        Try
            Adj = AddEmployeeAdjustment(CompanyAdjustments.TaxableSeriousIllHealthLumpSumKey, EmployeeNo, PayAmount)
            If Adj Is Nothing Then
                Adj = AddEmployeeAdjustment(CompanyAdjustments.NonTaxableSeriousIllHealthLumpSumKey, EmployeeNo, PayAmount)
            End If
        Catch ex As Exception
            Throw ex
        End Try

        Return Adj
    End Function

    ''' <summary>
    ''' Builds a seven-value adjustment row of employee number, adjustment number and amount,
    ''' followed by two zeros and two empty strings. The row is built only when the key is defined
    ''' and the employee is listed in EmployeesHaving; otherwise the result is Nothing, which drives
    ''' the fallbacks above.
    ''' </summary>
    Private Function AddEmployeeAdjustment(ByVal Key As String, ByVal EmployeeNo As Integer, ByVal PayAmount As Decimal) As Object()
        Dim Adj As Object() = Nothing
        Dim MyAdjustment As CompanyAdjustment

        Try
            If IPPAdjustments.CompanyAdjustments.Contains(Key) Then
                MyAdjustment = _IPPAdjustments.CompanyAdjustments(Key)
                If MyAdjustment.EmployeesHaving.Contains(EmployeeNo) Then
                    Adj = {EmployeeNo, MyAdjustment.AdjustmentNo, PayAmount, 0, 0, "", ""}
                End If
            End If
        Catch ex As Exception
            ' The exception is logged here and rethrown, so the callers above pass it on
            ' unchanged.
            ExceptionHandler.ExceptionLogger.LogException(ex)
            Throw ex
        End Try

        Return Adj
    End Function
End Class
