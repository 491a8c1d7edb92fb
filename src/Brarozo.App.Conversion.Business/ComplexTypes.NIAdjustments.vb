Imports Brarozo.App.Conversion.Common
Imports Brarozo.App.Conversion
Imports Brarozo.App.Conversion.DAL
Imports Brarozo.App.Conversion.ExceptionHandler

Partial Public Class ComplexTypes
    Implements IFlow

    ''' <summary>
    ''' Builds NI adjustment rows for every employee in EmployeesTable into a local table, then
    ''' hands each row to m_DALService to be written, returning False if any exception was logged on
    ''' the way. Writing starts only after the whole table is built, so one bad employee record
    ''' stops the build and no rows are sent.
    ''' </summary>
    Private Function WriteNIAdjustmentsTable() As Boolean

        Dim isSucceeded As Boolean = True
        Dim sPayFreq As String = ""
        Dim sLastPaid As String = ""
        Dim sEmpNo As String = ""
        Dim EmployeeNo As Integer = 0
        Dim IsDirector As Boolean
        Dim DataRow As Data.DataRow
        ' Column order here must match the order of the object arrays passed to LoadDataRow below,
        ' because values are placed by position.
        Dim dtNIAdjustment As DataTable = New DataTable()
        Dim P3Earnings1DTD As Decimal
        ' Per employee, these hold the NI1F and NI1G amounts: index 0 for the current period and 1
        ' to 3 for P1 to P3. They are subtracted from the employee and employer NI totals below.
        Dim NIEarningsLastAmountsArray As New ArrayList(3)
        Dim NIEarningsPreviousAmountsArray As New ArrayList(3)
        Dim item As Collections.DictionaryEntry

        Try
            With dtNIAdjustment
                .Columns.Add("EmployeeNo", GetType(Integer))
                .Columns.Add("PeriodNo", GetType(Integer))
                .Columns.Add("PeriodPaidTo", GetType(Integer))
                .Columns.Add("NewNICode", GetType(String))
                .Columns.Add("NewNIEarnings1A", GetType(Decimal))
                .Columns.Add("NewNIEarnings1B", GetType(Decimal))
                .Columns.Add("NewNIEarnings1C", GetType(Decimal))
                .Columns.Add("NewNIEarnings1D", GetType(Decimal))
                .Columns.Add("NewEmployeeNI", GetType(Decimal))
                .Columns.Add("NewEmployerNI", GetType(Decimal))
                .Columns.Add("UserAlteredData", GetType(Boolean))
                .Columns.Add("NewDirectorStatus", GetType(Boolean))
                .Columns.Add("OriginalLastPaid", GetType(Integer))
                .Rows.Clear()
                ' Both lists start empty, so four zeros are added to make indexes 0 to 3 valid for
                ' the Item assignments; an ArrayList indexer throws for an index at or past Count.
                For i As Integer = 0 To 3
                    NIEarningsLastAmountsArray.Add(0)
                    NIEarningsPreviousAmountsArray.Add(0)
                Next

                ' Each entry's Value is a DataRow from the old system holding the current period's
                ' NI figures and those of three earlier periods, P1 to P3, for one employee.
                For Each item In EmployeesTable
                    For i As Integer = 0 To 3
                        NIEarningsLastAmountsArray.Item(i) = 0
                        NIEarningsPreviousAmountsArray.Item(i) = 0
                    Next
                    ' DirectCast needs a String here, so a null PayFreq throws and ends the method
                    ' through the outer catch.
                    sPayFreq = DirectCast(CType(item.Value, Data.DataRow).Item("PayFreq"), String)
                    ' Upper-casing makes m and M both count as monthly. Example: with m_TaxYear 15
                    ' and a monthly employee, sLastPaid is "151", and appending "01" gives a first
                    ' PeriodNo of 15101; any other frequency gives 15001.
                    If sPayFreq.ToUpper <> "M" Then
                        sLastPaid = m_TaxYear.ToString + "0"
                    Else
                        sLastPaid = m_TaxYear.ToString + "1"
                    End If

                    ' Index n of both lists pairs with the period suffix: 0 is the current period,
                    ' 1 is P1, 2 is P2 and 3 is P3.
                    NIEarningsLastAmountsArray.Item(0) = CType(item.Value, Data.DataRow).Item("NI1FTD")
                    NIEarningsPreviousAmountsArray.Item(0) = CType(item.Value, Data.DataRow).Item("NI1GTD")
                    NIEarningsLastAmountsArray.Item(1) = CType(item.Value, Data.DataRow).Item("NI1FTDP1")
                    NIEarningsPreviousAmountsArray.Item(1) = CType(item.Value, Data.DataRow).Item("NI1GTDP1")
                    NIEarningsLastAmountsArray.Item(2) = CType(item.Value, Data.DataRow).Item("NI1FTDP2")
                    NIEarningsPreviousAmountsArray.Item(2) = CType(item.Value, Data.DataRow).Item("NI1GTDP2")
                    NIEarningsLastAmountsArray.Item(3) = CType(item.Value, Data.DataRow).Item("NI1FTDP3")
                    NIEarningsPreviousAmountsArray.Item(3) = CType(item.Value, Data.DataRow).Item("NI1GTDP3")

                    ' sEmpNo takes the EmpNo value, which serves as the key both for finding
                    ' the new employee number and for the earnings lookup below.
                    sEmpNo = CType(item.Value, Data.DataRow).Item("EmpNo").ToString
                    ' Find returns Nothing when no row matches; the next line then throws, sending
                    ' control to the outer catch, so the method returns False with no rows
                    ' written.
                    DataRow = m_EmployeeIDs.Rows.Find(sEmpNo.Trim)

                    ' Val reads the leading number of the text and gives 0 for non-numeric text;
                    ' the resulting Double is narrowed to Integer.
                    EmployeeNo = Val(DataRow.Item("EmployeeNo").ToString)
                    ' The Director text is converted to Boolean implicitly; text such as True or
                    ' False converts, while text that cannot convert throws and ends the method
                    ' through the outer catch.
                    IsDirector = CType(item.Value, Data.DataRow).Item("Director").ToString

                    ' The branch depends on the oldest period that has an NI letter: P3 gives four
                    ' rows, P2 gives three, P1 gives two, and an employee with none of these gets
                    ' no rows. Rows run from the oldest period first, so the current period always
                    ' takes the last suffix.
                    If CType(item.Value, Data.DataRow).Item("NILettP3").ToString.Trim.Length > 0 Then
                        ' The fourth band is looked up only when bands A, B and C for that period
                        ' are not all zero. For example, 0 + 0 + 0 gives 0 and skips the lookup.
                        ' The same variable carries the fourth band for every period, not only P3.
                        If (Val(CType(item.Value, Data.DataRow).Item("NI1ATDP3").ToString) + Val(CType(item.Value, Data.DataRow).Item("NI1BTDP3").ToString) + Val(CType(item.Value, Data.DataRow).Item("NI1CTDP3").ToString)) = 0 Then
                            P3Earnings1DTD = 0.0
                        Else
                            ' NIEarningsTableRow is keyed by the same EmpNo value; DirectCast
                            ' needs a Decimal here, so a null column throws.
                            P3Earnings1DTD = DirectCast(NIEarningsTableRow(sEmpNo).Item("P3Earnings1DTD"), Decimal)
                        End If
                        ' dtNIAdjustment has no primary key, so LoadDataRow always appends, and
                        ' True leaves the row Unchanged. Employee NI is NIEETDP3 less NI1FTDP3,
                        ' and employer NI is NIERTDP3 less NI1GTDP3; for example, 120.50 less
                        ' 20.50 gives 100. PeriodNo and PeriodPaidTo get the same value,
                        ' UserAlteredData is True and OriginalLastPaid is 0.
                        dtNIAdjustment.LoadDataRow(New Object() {EmployeeNo, CInt(sLastPaid + "01"), CInt(sLastPaid + "01"), (CType(item.Value, Data.DataRow).Item("NILettP3")), (CType(item.Value, Data.DataRow).Item("NI1ATDP3")), (CType(item.Value, Data.DataRow).Item("NI1BTDP3")), (CType(item.Value, Data.DataRow).Item("NI1CTDP3")), P3Earnings1DTD, (Val(CType(item.Value, Data.DataRow).Item("NIEETDP3")) - Val(NIEarningsLastAmountsArray.Item(3))), (Val(CType(item.Value, Data.DataRow).Item("NIERTDP3")) - Val(NIEarningsPreviousAmountsArray.Item(3))), True, IsDirector, 0}, True)
                        If (Val(CType(item.Value, Data.DataRow).Item("NI1ATDP2").ToString) + Val(CType(item.Value, Data.DataRow).Item("NI1BTDP2").ToString) + Val(CType(item.Value, Data.DataRow).Item("NI1CTDP2").ToString)) = 0 Then
                            P3Earnings1DTD = 0.0
                        Else
                            P3Earnings1DTD = DirectCast(NIEarningsTableRow(sEmpNo).Item("P2Earnings1DTD"), Decimal)
                        End If
                        ' P2 figures take the second suffix, 02, and subtract list index 2.
                        dtNIAdjustment.LoadDataRow(New Object() {EmployeeNo, CInt(sLastPaid + "02"), CInt(sLastPaid + "02"), (CType(item.Value, Data.DataRow).Item("NILettP2")), (CType(item.Value, Data.DataRow).Item("NI1ATDP2")), (CType(item.Value, Data.DataRow).Item("NI1BTDP2")), (CType(item.Value, Data.DataRow).Item("NI1CTDP2")), P3Earnings1DTD, (Val(CType(item.Value, Data.DataRow).Item("NIEETDP2")) - Val(NIEarningsLastAmountsArray.Item(2))), (Val(CType(item.Value, Data.DataRow).Item("NIERTDP2")) - Val(NIEarningsPreviousAmountsArray.Item(2))), True, IsDirector, 0}, True)
                        If (Val(CType(item.Value, Data.DataRow).Item("NI1ATDP1").ToString) + Val(CType(item.Value, Data.DataRow).Item("NI1BTDP1").ToString) + Val(CType(item.Value, Data.DataRow).Item("NI1CTDP1").ToString)) = 0 Then
                            P3Earnings1DTD = 0.0
                        Else
                            P3Earnings1DTD = DirectCast(NIEarningsTableRow(sEmpNo).Item("P1Earnings1DTD"), Decimal)
                        End If
                        ' P1 figures take suffix 03 and subtract list index 1.
                        dtNIAdjustment.LoadDataRow(New Object() {EmployeeNo, CInt(sLastPaid + "03"), CInt(sLastPaid + "03"), (CType(item.Value, Data.DataRow).Item("NILettP1")), (CType(item.Value, Data.DataRow).Item("NI1ATDP1")), (CType(item.Value, Data.DataRow).Item("NI1BTDP1")), (CType(item.Value, Data.DataRow).Item("NI1CTDP1")), P3Earnings1DTD, (Val(CType(item.Value, Data.DataRow).Item("NIEETDP1")) - Val(NIEarningsLastAmountsArray.Item(1))), (Val(CType(item.Value, Data.DataRow).Item("NIERTDP1")) - Val(NIEarningsPreviousAmountsArray.Item(1))), True, IsDirector, 0}, True)
                        If (Val(CType(item.Value, Data.DataRow).Item("NI1ATD").ToString) + Val(CType(item.Value, Data.DataRow).Item("NI1BTD").ToString) + Val(CType(item.Value, Data.DataRow).Item("NI1CTD").ToString)) = 0 Then
                            P3Earnings1DTD = 0.0
                        Else
                            P3Earnings1DTD = DirectCast(NIEarningsTableRow(sEmpNo).Item("Earnings1DTD"), Decimal)
                        End If
                        ' The current period is the fourth row here, with suffix 04, the NILett
                        ' letter and index 0 of both lists.
                        dtNIAdjustment.LoadDataRow(New Object() {EmployeeNo, CInt(sLastPaid + "04"), CInt(sLastPaid + "04"), (CType(item.Value, Data.DataRow).Item("NILett")), (CType(item.Value, Data.DataRow).Item("NI1ATD")), (CType(item.Value, Data.DataRow).Item("NI1BTD")), (CType(item.Value, Data.DataRow).Item("NI1CTD")), P3Earnings1DTD, (Val(CType(item.Value, Data.DataRow).Item("NIEETD")) - Val(NIEarningsLastAmountsArray.Item(0))), (Val(CType(item.Value, Data.DataRow).Item("NIERTD")) - Val(NIEarningsPreviousAmountsArray.Item(0))), True, IsDirector, 0}, True)
                    ElseIf CType(item.Value, Data.DataRow).Item("NILettP2").ToString.Trim.Length > 0 Then
                        ' Here P2 is the oldest period with a letter, so it takes suffix 01, and
                        ' the later periods follow in order: P1 takes 02 and the current period
                        ' takes 03.
                        If (Val(CType(item.Value, Data.DataRow).Item("NI1ATDP2").ToString) + Val(CType(item.Value, Data.DataRow).Item("NI1BTDP2").ToString) + Val(CType(item.Value, Data.DataRow).Item("NI1CTDP2").ToString)) = 0 Then
                            P3Earnings1DTD = 0.0
                        Else
                            P3Earnings1DTD = DirectCast(NIEarningsTableRow(sEmpNo).Item("P2Earnings1DTD"), Decimal)
                        End If
                        dtNIAdjustment.LoadDataRow(New Object() {EmployeeNo, CInt(sLastPaid + "01"), CInt(sLastPaid + "01"), (CType(item.Value, Data.DataRow).Item("NILettP2")), (CType(item.Value, Data.DataRow).Item("NI1ATDP2")), (CType(item.Value, Data.DataRow).Item("NI1BTDP2")), (CType(item.Value, Data.DataRow).Item("NI1CTDP2")), P3Earnings1DTD, (Val(CType(item.Value, Data.DataRow).Item("NIEETDP2")) - Val(NIEarningsLastAmountsArray.Item(2))), (Val(CType(item.Value, Data.DataRow).Item("NIERTDP2")) - Val(NIEarningsPreviousAmountsArray.Item(2))), True, IsDirector, 0}, True)
                        If (Val(CType(item.Value, Data.DataRow).Item("NI1ATDP1").ToString) + Val(CType(item.Value, Data.DataRow).Item("NI1BTDP1").ToString) + Val(CType(item.Value, Data.DataRow).Item("NI1CTDP1").ToString)) = 0 Then
                            P3Earnings1DTD = 0.0
                        Else
                            P3Earnings1DTD = DirectCast(NIEarningsTableRow(sEmpNo).Item("P1Earnings1DTD"), Decimal)
                        End If
                        dtNIAdjustment.LoadDataRow(New Object() {EmployeeNo, CInt(sLastPaid + "02"), CInt(sLastPaid + "02"), (CType(item.Value, Data.DataRow).Item("NILettP1")), (CType(item.Value, Data.DataRow).Item("NI1ATDP1")), (CType(item.Value, Data.DataRow).Item("NI1BTDP1")), (CType(item.Value, Data.DataRow).Item("NI1CTDP1")), P3Earnings1DTD, (Val(CType(item.Value, Data.DataRow).Item("NIEETDP1")) - Val(NIEarningsLastAmountsArray.Item(1))), (Val(CType(item.Value, Data.DataRow).Item("NIERTDP1")) - Val(NIEarningsPreviousAmountsArray.Item(1))), True, IsDirector, 0}, True)
                        If (Val(CType(item.Value, Data.DataRow).Item("NI1ATD").ToString) + Val(CType(item.Value, Data.DataRow).Item("NI1BTD").ToString) + Val(CType(item.Value, Data.DataRow).Item("NI1CTD").ToString)) = 0 Then
                            P3Earnings1DTD = 0.0
                        Else
                            P3Earnings1DTD = DirectCast(NIEarningsTableRow(sEmpNo).Item("Earnings1DTD"), Decimal)
                        End If
                        dtNIAdjustment.LoadDataRow(New Object() {EmployeeNo, CInt(sLastPaid + "03"), CInt(sLastPaid + "03"), (CType(item.Value, Data.DataRow).Item("NILett")), (CType(item.Value, Data.DataRow).Item("NI1ATD")), (CType(item.Value, Data.DataRow).Item("NI1BTD")), (CType(item.Value, Data.DataRow).Item("NI1CTD")), P3Earnings1DTD, (Val(CType(item.Value, Data.DataRow).Item("NIEETD")) - Val(NIEarningsLastAmountsArray.Item(0))), (Val(CType(item.Value, Data.DataRow).Item("NIERTD")) - Val(NIEarningsPreviousAmountsArray.Item(0))), True, IsDirector, 0}, True)
                    ElseIf CType(item.Value, Data.DataRow).Item("NILettP1").ToString.Trim.Length > 0 Then
                        ' Only P1 and the current period get rows here, with suffixes 01 and 02.
                        If (Val(CType(item.Value, Data.DataRow).Item("NI1ATDP1").ToString) + Val(CType(item.Value, Data.DataRow).Item("NI1BTDP1").ToString) + Val(CType(item.Value, Data.DataRow).Item("NI1CTDP1").ToString)) = 0 Then
                            P3Earnings1DTD = 0.0
                        Else
                            P3Earnings1DTD = DirectCast(NIEarningsTableRow(sEmpNo).Item("P1Earnings1DTD"), Decimal)
                        End If
                        dtNIAdjustment.LoadDataRow(New Object() {EmployeeNo, CInt(sLastPaid + "01"), CInt(sLastPaid + "01"), (CType(item.Value, Data.DataRow).Item("NILettP1")), (CType(item.Value, Data.DataRow).Item("NI1ATDP1")), (CType(item.Value, Data.DataRow).Item("NI1BTDP1")), (CType(item.Value, Data.DataRow).Item("NI1CTDP1")), P3Earnings1DTD, (Val(CType(item.Value, Data.DataRow).Item("NIEETDP1")) - Val(NIEarningsLastAmountsArray.Item(1))), (Val(CType(item.Value, Data.DataRow).Item("NIERTDP1")) - Val(NIEarningsPreviousAmountsArray.Item(1))), True, IsDirector, 0}, True)
                        If (Val(CType(item.Value, Data.DataRow).Item("NI1ATD").ToString) + Val(CType(item.Value, Data.DataRow).Item("NI1BTD").ToString) + Val(CType(item.Value, Data.DataRow).Item("NI1CTD").ToString)) = 0 Then
                            P3Earnings1DTD = 0.0
                        Else
                            P3Earnings1DTD = DirectCast(NIEarningsTableRow(sEmpNo).Item("Earnings1DTD"), Decimal)
                        End If
                        dtNIAdjustment.LoadDataRow(New Object() {EmployeeNo, CInt(sLastPaid + "02"), CInt(sLastPaid + "02"), (CType(item.Value, Data.DataRow).Item("NILett")), (CType(item.Value, Data.DataRow).Item("NI1ATD")), (CType(item.Value, Data.DataRow).Item("NI1BTD")), (CType(item.Value, Data.DataRow).Item("NI1CTD")), P3Earnings1DTD, (Val(CType(item.Value, Data.DataRow).Item("NIEETD")) - Val(NIEarningsLastAmountsArray.Item(0))), (Val(CType(item.Value, Data.DataRow).Item("NIERTD")) - Val(NIEarningsPreviousAmountsArray.Item(0))), True, IsDirector, 0}, True)
                    End If
                Next
            End With

            ' An exception here, for example when m_DALService is Nothing, is outside the inner
            ' Try and goes to the outer catch.
            With m_DALService.InputData
                Try
                    .DataTable = New DataTable
                    ' The service works on a copy of the built table, and its rows are the ones
                    ' handed over one at a time below.
                    .DataTable = dtNIAdjustment.Copy
                    ' The request name tells the service which write to perform for each row.
                    .DataRequirement = "WriteNIAdjustTable"
                    .Company = m_Company

                    ' There is one ProcessData call per row, each made after CurrentRow is set.
                    ' Rows go in the order they were loaded, so each employee's oldest period is
                    ' written first.
                    For Each DataRow In .DataTable.Rows
                        m_DALService.CurrentRow = DataRow
                        m_DALService.ProcessData()
                    Next
                Catch ex As Exception
                    ' An exception from any row is logged here and skips the remaining rows; the
                    ' method still returns normally, with False.
                    ExceptionLogger.LogException(ex)
                    isSucceeded = False
                End Try
            End With
        Catch ex As Exception
            ' Errors while building rows land here; since writing has not started at that point,
            ' no row has been sent.
            ExceptionLogger.LogException(ex)
            isSucceeded = False
        End Try

        ' True only when neither catch ran.
        Return isSucceeded
    End Function

End Class
