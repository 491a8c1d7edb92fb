Imports Brarozo.App.Conversion.Common.DataUtilities
Imports Brarozo.App.Conversion.ExceptionHandler

Partial Public Class ComplexTypes
    Implements IFlow

    ''' <summary>
    ''' Builds one import row per employee and writes each row to the database through m_DALService.
    ''' It first loads NI earnings and pension (WPR) rows into lookups keyed by employee number. It
    ''' then removes from EmployeePaymentsTable every employee whose NI letters and year-to-date
    ''' figures are all blank or zero. Next it walks EmployeesTable, working out bank details, pay
    ''' per pay frequency, period codes, dates, NI and tax totals, student loan, sick-pay pattern
    ''' and pension fields, and loads them into an 82-column DataTable. Finally each row is sent to
    ''' the database keyed by its employee number. Any exception is logged and makes the result
    ''' False.
    ''' </summary>
    Private Function WriteIPPEmployeeTable() As Boolean
        ' This is passed as the DataRequirement of the database input at the end, so it selects
        ' the write operation the DAL service performs for each row.
        Const MEP = "WRITEEMPLOYEES"

        ' Starts True and is set to False by every Catch block, so the return value reports
        ' whether any step logged an exception. Processing still carries on wherever a local
        ' handler exists.
        Dim blnOK As Boolean = True

        ' These values are declared once, outside the employee loop, so they keep their values
        ' from one employee to the next. Only the bank fields, the payment method, the
        ' student-loan fields and the NI figures are explicitly reset or recomputed for each row;
        ' an employee whose fields cannot all be read is skipped.
        Dim lngEmpNo As Long = 0,
                strEmpCode As String = "",
                strBankSortCode As String = "",
                strBankActNo As String = "",
                strBankActName As String = "",
                strBankName As String = "",
                strBACSPayref As String = "",
                strBoSAcNo As String = "",
                strLastPayRun As String = "",
                intPrvTaxWk As Integer = 0,
                strPayrollFrequency As String = "", strActiveStatus As String = "",
                strMarStat As String = "", strFinishDate As String = "",
                sblnMaleEmployee As Boolean = False,
                strNextPayrollFrequency As String = "",
                decBACSCurrentSalary As Decimal,
                decPrvTDPayForm3 As Decimal, strPrvTaxWk As String = "",
                decPrvTD_TaxForm3 As Decimal, strPrvTaxCode As String = "",
                decPrvTDNIPayForm3 As Decimal, strPrvLeftDate As String = "", strPrvPeriod As String = "",
                strDOB As String = "", strStartDate As String = "",
                strTaxCode As String = "",
                strNextPayMethod As String = "",
                sintStudentLoanEngaged As Short,
                sblnTerminated As Boolean, blnTerminated As Boolean = False,
                objTemp As Object,
                intDept As Short,
                sblnNewEmployee As Boolean,
                strStudentLoanEndDate As String = "",
                sintDirectorPeriodNo As Integer,
                strDirectorPeriod As String = "",
                strSconNo As String = "", sblnAltDir As Boolean,
                sblnNormalDir As Boolean,
                strPensionStartDate As String = "",
                strP45Type As String = "",
                strSSPQualifyingPattern As String = "",
                decEETDP1 As Decimal, decNIRTDP1 As Decimal,
                decNI1ATDP1 As Decimal, decNI1BTDP1 As Decimal, decNI1CTDP1 As Decimal,
                decNI1D As Decimal, decNI1F As Decimal, decNI1G As Decimal,
                decStudentLoanYTD As Decimal,
                decRTIBenTaxedViaPayYTD As Decimal,
                decRTIPenContPAIDYTD As Decimal, decRTIPenContNOTPAIDYTD As Decimal,
                blnP46ExpatEEACit As Boolean, blnP46Expatepm6Status As Boolean,
                strEMailAddress As String = ""

        ' aCell is reused to read the lookup tables, and dbEntry walks the non-generic
        ' dictionaries of source rows. dtDBEmployees is the table that is finally copied into the
        ' database input.
        Dim aCell As DataRow,
            dtDBEmployees As DataTable = New DataTable,
            dbEntry As DictionaryEntry,
            strArlRef As String

        ' The outer handler catches any failure that is not caught by an inner Try. A failure
        ' there ends the whole run and returns False.
        Try

            ' Loads the NI earnings rows. Only their Earnings1DTD value is used later, as the
            ' InitialNIEarnings1D figure for employees with a blank NILettP1.
            Dim mempName As String = "GETNIEARNINGS"
            ' GetPMEntities reports success through its return value. The rows themselves are read
            ' from m_DALService.OutputData.
            blnOK = GetPMEntities(mempName, Nothing)

            If blnOK Then
                With m_DALService
                    ' Copying keeps these rows independent of the DAL output table. The lookup
                    ' below then stores DataRows keyed by the EmployeeID text, which is matched
                    ' later against lngEmpNo.ToString.
                    m_NIEarningsTable = .OutputData.DataTable.Copy
                    For Each aCell In m_NIEarningsTable.Rows
                        NIEarningsTable.Add(aCell.Item("EmployeeID").ToString, aCell)
                    Next
                End With
            End If

            ' Loads the pension auto-enrolment and NEST values. The employee loop reads these
            ' through EmployeeWPRTableRow, keyed by employee number.
            Dim mempNameWS As String = "EMPLOYEEWPRVALUES"
            If GetPMEntities(mempNameWS, Nothing) Then
                With m_DALService
                    m_EmployeeWPRTable = .OutputData.DataTable.Copy
                    For Each aCell In m_EmployeeWPRTable.Rows
                        ' Keyed by the EmpNo text, so every later lookup must build its key with
                        ' lngEmpNo.ToString in the same form.
                        EmployeeWPRTable.Add(aCell.Item("EmpNo").ToString, aCell)
                    Next
                End With
            Else
                blnOK = False
            End If

            ' Keys are gathered here and removed afterwards, because removing entries from
            ' EmployeePaymentsTable while it is being enumerated with For Each would break the
            ' enumeration.
            Dim objEmployeesWithoutPayTodate As ArrayList = New ArrayList
            For Each dbEntry In EmployeePaymentsTable
                Try
                    ' An employee is dropped only when both NI letters are blank and every
                    ' year-to-date amount is zero. Val returns 0 for an empty string, so blank
                    ' amounts count as zero. Because And evaluates every term, a missing column
                    ' raises an exception, which is logged, and that employee is kept.
                    If ((CType(dbEntry.Value, DataRow).Item("NILettP1").ToString.Trim = "") _
                    And (Val(CType(dbEntry.Value, DataRow).Item("HolPayTD").ToString) = 0.0#) _
                    And (Val(CType(dbEntry.Value, DataRow).Item("NIEETDP1").ToString) = 0.0#) _
                    And (Val(CType(dbEntry.Value, DataRow).Item("NIERTDP1").ToString) = 0.0#) _
                    And (Val(CType(dbEntry.Value, DataRow).Item("NI1ATDP1").ToString) = 0.0#) _
                    And (Val(CType(dbEntry.Value, DataRow).Item("NI1BTDP1").ToString) = 0.0#) _
                    And (Val(CType(dbEntry.Value, DataRow).Item("NI1CTDP1").ToString) = 0.0#) _
                    And (Val(CType(dbEntry.Value, DataRow).Item("NI1DTDP1").ToString) = 0.0#) _
                    And (CType(dbEntry.Value, DataRow).Item("NILettP2").ToString.Trim = "") _
                    And (Val(CType(dbEntry.Value, DataRow).Item("NIEETDP2").ToString) = 0.0#) _
                    And (Val(CType(dbEntry.Value, DataRow).Item("NIERTDP2").ToString) = 0.0#) _
                    And (Val(CType(dbEntry.Value, DataRow).Item("NI1ATDP2").ToString) = 0.0#) _
                    And (Val(CType(dbEntry.Value, DataRow).Item("NI1BTDP2").ToString) = 0.0#) _
                    And (Val(CType(dbEntry.Value, DataRow).Item("NI1CTDP2").ToString) = 0.0#) _
                    And (Val(CType(dbEntry.Value, DataRow).Item("NI1DTDP2").ToString) = 0.0#) _
                    And (Val(CType(dbEntry.Value, DataRow).Item("RTIBenTaxedViaPayYTD").ToString) = 0.0#) _
                    And (Val(CType(dbEntry.Value, DataRow).Item("RTIPenContPAIDYTD").ToString) = 0.0#) _
                    And (Val(CType(dbEntry.Value, DataRow).Item("RTIPenContNOTPAIDYTD").ToString) = 0.0#)) Then
                        objEmployeesWithoutPayTodate.Add(CType(dbEntry.Value, DataRow).Item("EmpNo").ToString)
                    End If
                Catch ex As Exception
                    ExceptionLogger.LogException(ex)
                    blnOK = False
                End Try
            Next

            ' After this step, only employees with at least one NI letter or a non-zero figure
            ' remain in EmployeePaymentsTable. This decides blnTerminated and sblnNewEmployee
            ' later.
            For Each strArlRef In objEmployeesWithoutPayTodate
                EmployeePaymentsTable.Remove(strArlRef)
            Next


            With dtDBEmployees
                ' The column order here must match the order of the value array passed to
                ' LoadDataRow below. Values are placed by position, not by name.
                .Columns.Add(New DataColumn("EmployeeNo", GetType(Integer)))
                .Columns.Add(New DataColumn("EmployeeCode", GetType(String)))
                .Columns.Add(New DataColumn("BankSortCode", GetType(String)))
                .Columns.Add(New DataColumn("BankAccountNo", GetType(String)))
                .Columns.Add(New DataColumn("BankAccountName", GetType(String)))
                .Columns.Add(New DataColumn("CompanyBankFrom", GetType(Short)))
                .Columns.Add(New DataColumn("CurrentSalary", GetType(Decimal)))
                .Columns.Add(New DataColumn("LastPayRun", GetType(Integer)))
                .Columns.Add(New DataColumn("PaidUpTo", GetType(Integer)))
                .Columns.Add(New DataColumn("LastPaid", GetType(Integer)))
                .Columns.Add(New DataColumn("CurrentNIRate", GetType(String)))
                .Columns.Add(New DataColumn("InitialEmployeeNIYTD", GetType(Decimal)))
                .Columns.Add(New DataColumn("InitialEmployerNIYTD", GetType(Decimal)))
                .Columns.Add(New DataColumn("InitialNIEarnings1AYTD", GetType(Decimal)))
                .Columns.Add(New DataColumn("InitialNIEarnings1BYTD", GetType(Decimal)))
                .Columns.Add(New DataColumn("InitialNIEarnings1CYTD", GetType(Decimal)))
                .Columns.Add(New DataColumn("InitialNIEarnings1D", GetType(Decimal)))
                .Columns.Add(New DataColumn("ActiveStatus", GetType(Byte)))
                .Columns.Add(New DataColumn("NewEmployee", GetType(Boolean)))
                .Columns.Add(New DataColumn("Male", GetType(Boolean)))
                .Columns.Add(New DataColumn("SCONNO", GetType(String)))
                .Columns.Add(New DataColumn("MaritalStatus", GetType(String)))
                .Columns.Add(New DataColumn("CurrentPayFrequency", GetType(String)))
                .Columns.Add(New DataColumn("CurrentPayMethod", GetType(String)))
                .Columns.Add(New DataColumn("DOB", GetType(Date)))
                .Columns.Add(New DataColumn("StartDate", GetType(Date)))
                .Columns.Add(New DataColumn("FinishDate", GetType(Date)))
                .Columns.Add(New DataColumn("SSPQualifyingPattern", GetType(String)))
                .Columns.Add(New DataColumn("EmploymentStatus", GetType(Byte)))
                .Columns.Add(New DataColumn("InitialSSPCurrentWeek", GetType(Short)))
                .Columns.Add(New DataColumn("InitialStudentLoan", GetType(Decimal)))
                .Columns.Add(New DataColumn("StudentLoanEndDate", GetType(Date)))
                .Columns.Add(New DataColumn("StudentLoanEngaged", GetType(Short)))
                .Columns.Add(New DataColumn("BankReference", GetType(String)))
                .Columns.Add(New DataColumn("DepartmentNo", GetType(Short)))
                .Columns.Add(New DataColumn("InitialGrossTaxableYTD", GetType(Decimal)))
                .Columns.Add(New DataColumn("InitialTaxPaidYTD", GetType(Decimal)))
                .Columns.Add(New DataColumn("InitialGrossNIableYTD", GetType(Decimal)))
                .Columns.Add(New DataColumn("DirectorAppropriatePension", GetType(String)))
                .Columns.Add(New DataColumn("HolidayPeriod", GetType(String)))
                .Columns.Add(New DataColumn("HolidayDiaryValue", GetType(Decimal)))
                .Columns.Add(New DataColumn("P45Sent", GetType(String)))
                .Columns.Add(New DataColumn("DirectorSince", GetType(Integer)))
                .Columns.Add(New DataColumn("CurrentTaxCode", GetType(String)))
                .Columns.Add(New DataColumn("BankSpare1", GetType(String)))
                .Columns.Add(New DataColumn("P45Type", GetType(String)))
                .Columns.Add(New DataColumn("P45PrevPAYEOffice", GetType(String)))
                .Columns.Add(New DataColumn("P45PrevPAYERef", GetType(String)))
                .Columns.Add(New DataColumn("P46PenPrevEmployer", GetType(String)))
                .Columns.Add(New DataColumn("P45PrevLeft", GetType(Date)))
                .Columns.Add(New DataColumn("P45PrevTaxCode", GetType(String)))
                .Columns.Add(New DataColumn("P45PrevPeriod", GetType(String)))
                .Columns.Add(New DataColumn("P46PenPensionStartDate", GetType(Date)))
                .Columns.Add(New DataColumn("P46PenAnnualPension", GetType(Decimal)))
                .Columns.Add(New DataColumn("P46PenRecentlyBereaved", GetType(Boolean)))
                .Columns.Add(New DataColumn("P46Section", GetType(String)))
                .Columns.Add(New DataColumn("TrivComPmtType", GetType(Integer)))
                .Columns.Add(New DataColumn("TrivComPmtValue", GetType(Decimal)))
                .Columns.Add(New DataColumn("TrivComPmtSent", GetType(Boolean)))
                .Columns.Add(New DataColumn("PAEWorkerStatus", GetType(Integer)))
                .Columns.Add(New DataColumn("PAEMemberOfQs", GetType(Boolean)))
                .Columns.Add(New DataColumn("PAEWorksOutsideUK", GetType(Boolean)))
                .Columns.Add(New DataColumn("PAEFundNo", GetType(Integer)))
                .Columns.Add(New DataColumn("PAEDate", GetType(Date)))
                .Columns.Add(New DataColumn("PAEPostponementDate", GetType(Date)))
                .Columns.Add(New DataColumn("PAEOptInDate", GetType(Date)))
                .Columns.Add(New DataColumn("PAEOptOutDate", GetType(Date)))
                .Columns.Add(New DataColumn("PAEOptOutRefNo", GetType(String)))
                .Columns.Add(New DataColumn("PAEPensionInfoProvided", GetType(Date)))
                .Columns.Add(New DataColumn("NESTGroup", GetType(Integer)))
                .Columns.Add(New DataColumn("NESTDateGroupChanged", GetType(Date)))
                .Columns.Add(New DataColumn("NESTPaySource", GetType(Integer)))
                .Columns.Add(New DataColumn("NESTNoNINum", GetType(Boolean)))
                .Columns.Add(New DataColumn("NESTDatePaySourceChanged", GetType(Date)))
                .Columns.Add(New DataColumn("Country", GetType(String)))
                .Columns.Add(New DataColumn("RTIFPSLeaveDate", GetType(Date)))
                .Columns.Add(New DataColumn("P46ExpatSection", GetType(String)))
                .Columns.Add(New DataColumn("EEACitizen", GetType(Boolean)))
                .Columns.Add(New DataColumn("EPM6ModScheme", GetType(Boolean)))
                .Columns.Add(New DataColumn("DirNormalNI", GetType(Boolean)))
                .Columns.Add(New DataColumn("CurrentDirector", GetType(Boolean)))
                .Columns.Add(New DataColumn("EMailAddress", GetType(String)))


                .Rows.Clear()

                For Each dbEntry In EmployeesTable
                    Try

                        ' The bank fields are cleared for every employee, so a row without a
                        ' usable BankCode gets empty sort code, account number and payee values
                        ' rather than the previous employee's.
                        strBankSortCode = ""
                        strBankActNo = ""
                        strBankActName = ""
                        strBankName = ""

                        ' A BankCode that is blank or exactly "--" is treated as no bank details,
                        ' and the sort code and account number stay empty.
                        If ((Not CType(dbEntry.Value, DataRow).Item("BankCode").ToString.Trim = "") And (Not CType(dbEntry.Value, DataRow).Item("BankCode").ToString = "--")) Then

                            strBankSortCode = CType(dbEntry.Value, DataRow).Item("BankCode").ToString
                            ' Only a six-character code with no dash at the third position is
                            ' reformatted, for example "123456" becomes "12-34-56". Codes that
                            ' already contain dashes, or that have another length, are kept as
                            ' they are.
                            If ((strBankSortCode.Length = 6) And (Not Mid(strBankSortCode, 3, 1) = "-")) Then
                                strBankSortCode = String.Concat(Left(strBankSortCode, 2), "-", Mid(strBankSortCode, 3, 2), "-", Mid(strBankSortCode, 5, 2))
                            End If

                            If Not CType(dbEntry.Value, DataRow).Item("BankCode").ToString.Trim = "" Then
                                strBankActNo = CType(dbEntry.Value, DataRow).Item("BankAcNo").ToString
                            Else
                                strBankActNo = CType(dbEntry.Value, DataRow).Item("BSocAcNo").ToString
                            End If

                            ' The account number is cut to its first eight characters, so
                            ' "1234567890" becomes "12345678".
                            If strBankActNo.Length > 8 Then
                                If strBankActNo.Length > 8 Then strBankActNo = strBankActNo.Substring(0, 8)
                            End If
                        End If

                        ' BankName is held in strBankName, and BSocAcno goes to the BankReference
                        ' column.
                        strBankName = CType(dbEntry.Value, DataRow).Item("BankName").ToString
                        strBankActName = CType(dbEntry.Value, DataRow).Item("PAYEE").ToString
                        strBoSAcNo = CType(dbEntry.Value, DataRow).Item("BSocAcno").ToString

                        ' EmpNo is converted implicitly to Long. A null or non-numeric value
                        ' throws here, and the exception is logged by the Catch of this Try.
                        lngEmpNo = CType(dbEntry.Value, DataRow).Item("EmpNo")
                        ' blnTerminated is True when the employee is still in the filtered
                        ' EmployeePaymentsTable. When it is True, all year-to-date figures are
                        ' zeroed further down.
                        If EmployeePaymentsTable.ContainsKey(CStr(lngEmpNo)) Then blnTerminated = True Else blnTerminated = False

                        ' Places the number right-aligned in the first five characters of a
                        ' ten-character code. For employee 42, Insert at index 3 gives three
                        ' spaces, "42" and the remaining spaces, and Substring keeps the first ten
                        ' characters. A number with more than five digits gives a negative index
                        ' and throws.
                        strEmpCode = "          "
                        strEmpCode = strEmpCode.Insert(5 - lngEmpNo.ToString.Length, lngEmpNo.ToString)
                        strEmpCode = strEmpCode.Substring(0, 10)

                        strPayrollFrequency = CType(dbEntry.Value, DataRow).Item("PayFreq")

                        'SAGE Figures used for 1STP45
                        decPrvTDPayForm3 = CType(dbEntry.Value, DataRow).Item("TaxPayTD")
                        ' Gross taxable pay is the current pay-to-date plus the P45 pay from the
                        ' previous employment. For example, 10000 plus 2000 gives 12000 for
                        ' InitialGrossTaxableYTD.
                        decPrvTDPayForm3 = decPrvTDPayForm3 + CDec(CType(dbEntry.Value, DataRow).Item("TaxPayP45"))

                        decPrvTD_TaxForm3 = CType(dbEntry.Value, DataRow).Item("TaxTD")
                        ' Tax paid is likewise the sum of this employment's tax to date and the
                        ' tax on the P45.
                        decPrvTD_TaxForm3 = decPrvTD_TaxForm3 + CDec(CType(dbEntry.Value, DataRow).Item("TaxP45"))

                        decPrvTDNIPayForm3 = CType(dbEntry.Value, DataRow).Item("NIPayTD")
                        ' NIable pay is NIPayTD plus TaxPayP45, and it is written to
                        ' InitialGrossNIableYTD.
                        decPrvTDNIPayForm3 = decPrvTDNIPayForm3 + CDec(CType(dbEntry.Value, DataRow).Item("TaxPayP45"))

                        ' A salary is calculated only when RateInd is "A" or "W", or when the pay
                        ' frequency is "M". Every other employee gets 0.
                        If CType(dbEntry.Value, DataRow).Item("RateInd").ToString = "A" Or CType(dbEntry.Value, DataRow).Item("RateInd").ToString = "W" Or CType(dbEntry.Value, DataRow).Item("PayFreq").ToString = "M" Then  'If in Current data there are some salaried employees
                            decBACSCurrentSalary = CType(dbEntry.Value, DataRow).Item("PayRate")
                            Dim dblstdHrs As Decimal = CType(dbEntry.Value, DataRow).Item("StdHours")
                            If CType(dbEntry.Value, DataRow).Item("RateInd").ToString = "W" Then
                                Select Case strPayrollFrequency.ToUpper
                                    Case "W"
                                        ' A weekly rate is multiplied by the number of weeks in
                                        ' the pay period. For a monthly payroll it is multiplied
                                        ' by 52 and divided by 12. For example, 300 a week paid
                                        ' monthly is 1300.00. A frequency outside these four codes
                                        ' leaves PayRate unchanged.
                                        decBACSCurrentSalary = decBACSCurrentSalary  'weekly salary * 1
                                    Case "2"
                                        decBACSCurrentSalary = decBACSCurrentSalary * 2 ' weekly salary * 2
                                    Case "4"
                                        decBACSCurrentSalary = decBACSCurrentSalary * 4  'weekly salary * 4
                                    Case "M"
                                        ' The added 0.001 makes an exact half-penny round up,
                                        ' because Math.Round uses banker's rounding by default.
                                        ' For example, 10.125 becomes 10.126 and rounds to 10.13
                                        ' instead of 10.12.
                                        decBACSCurrentSalary = Math.Round(decBACSCurrentSalary * 52 / 12 + 0.001D, 2) ' weekly salary * 52/12
                                End Select
                            Else
                                Select Case strPayrollFrequency.ToUpper
                                    Case "W"
                                        ' An annual amount is divided by the number of pay periods
                                        ' in a year: 52, 26, 13 or 12. For example, 25000 paid
                                        ' weekly gives 480.769..., and with the nudge this rounds
                                        ' to 480.77.
                                        decBACSCurrentSalary = Math.Round(decBACSCurrentSalary / 52 + 0.001D, 2)    'annual salary / 52 * 1
                                    Case "2"
                                        decBACSCurrentSalary = Math.Round(decBACSCurrentSalary / 26 + 0.001D, 2)   'annual salary / 26 * 1
                                    Case "4"
                                        decBACSCurrentSalary = Math.Round(decBACSCurrentSalary / 13 + 0.001D, 2)  'annual salary / 13 * 1
                                    Case "M"
                                        ' This branch is reached only by monthly employees whose
                                        ' RateInd is neither "A" nor "W". Their PayRate is treated
                                        ' as a rate per standard hour, so 37.5 hours at 10 gives
                                        ' 37.5 × 52 / 12 × 10 = 1625.00.
                                        If Not CType(dbEntry.Value, DataRow).Item("RateInd").ToString = "A" Then
                                            decBACSCurrentSalary = Math.Round(dblstdHrs * 52 / 12 * decBACSCurrentSalary + 0.001D, 2)
                                        Else
                                            decBACSCurrentSalary = Math.Round(decBACSCurrentSalary / 12 + 0.001D, 2)   ' Anual salary / 12 
                                        End If

                                End Select
                            End If
                        Else
                            decBACSCurrentSalary = 0.0#
                        End If

                        sblnTerminated = CType(dbEntry.Value, DataRow).Item("Terminated")

                        ' A current employee's last period is taken directly from LastTax.
                        If Not sblnTerminated Then
                            intPrvTaxWk = CShort(CType(dbEntry.Value, DataRow).Item("LastTax"))
                        Else
                            ' For a terminated employee, LastPayment is used without its first
                            ' character. Val then reads the leading digits of what remains and
                            ' gives 0 if there are none. When LastPayment is null or blank,
                            ' LastTax is used instead.
                            objTemp = CType(dbEntry.Value, DataRow).Item("LastPayment")
                            If (Not IsDBNull(objTemp)) Then
                                If Not CStr(objTemp).Trim = "" Then
                                    strPrvTaxWk = CStr(objTemp)
                                    strPrvTaxWk = strPrvTaxWk.Substring(1)
                                Else
                                    strPrvTaxWk = CType(dbEntry.Value, DataRow).Item("LastTax")
                                End If
                            Else
                                strPrvTaxWk = CType(dbEntry.Value, DataRow).Item("LastTax")
                            End If
                            intPrvTaxWk = CInt(Val(strPrvTaxWk))
                        End If

                        ' LastPayRun is the tax year, then "1" for monthly or "0" for any other
                        ' frequency, then the period as two digits. Period 7 on a monthly payroll
                        ' therefore ends in "107", and week 23 ends in "023". The same value fills
                        ' LastPayRun, PaidUpTo and LastPaid.
                        strLastPayRun = intPrvTaxWk.ToString
                        If strPayrollFrequency = "M" Then
                            strLastPayRun = CStr(m_TaxYear) + "1" + intPrvTaxWk.ToString("00")
                        Else
                            strLastPayRun = CStr(m_TaxYear) + "0" + intPrvTaxWk.ToString("00")
                        End If
                        sintDirectorPeriodNo = CType(dbEntry.Value, DataRow).Item("DirPrd")
                        ' DirectorSince uses the same pattern, always with "0", so director period
                        ' 5 gives the tax year followed by "005".
                        strDirectorPeriod = CStr(m_TaxYear) + "0" + sintDirectorPeriodNo.ToString("00")
                        sblnAltDir = CType(dbEntry.Value, DataRow).Item("AlternativeDirector")
                        ' CurrentDirector is True when either the AlternativeDirector flag or the
                        ' Director flag is set. DirNormalNI takes only AlternativeDirector.
                        sblnNormalDir = (CBool(CType(dbEntry.Value, DataRow).Item("AlternativeDirector")) Or CBool(CType(dbEntry.Value, DataRow).Item("Director")))

                        ' Lstatus is mapped to the ActiveStatus code: 8 becomes 3, 9 becomes 2, 10
                        ' becomes 4, and any other value, including an empty one, becomes 1.
                        strActiveStatus = CType(dbEntry.Value, DataRow).Item("Lstatus").ToString
                        Select Case strActiveStatus
                            Case "8"
                                strActiveStatus = "3"
                            Case "9"
                                strActiveStatus = "2"
                            Case "10"
                                strActiveStatus = "4"
                            Case Else
                                strActiveStatus = "1"
                        End Select

                        ' This is the reverse of blnTerminated: only an employee who is absent
                        ' from the filtered payments table is flagged as new.
                        If EmployeePaymentsTable.ContainsKey(lngEmpNo.ToString) Then
                            sblnNewEmployee = False
                        Else
                            sblnNewEmployee = True
                        End If

                        ' Only an exact "M" gives Male = True. Lowercase letters, blanks and other
                        ' values all give False.
                        If CType(dbEntry.Value, DataRow).Item("Sex").ToString = "M" Then sblnMaleEmployee = True Else sblnMaleEmployee = False

                        ' Only the first character is kept. An empty MaritalStatus makes Substring
                        ' throw, and the exception is logged for this employee.
                        strMarStat = CType(dbEntry.Value, DataRow).Item("MaritalStatus").ToString.Substring(0, 1)

                        ' Department numbers are used only when departments exist. Otherwise every
                        ' employee goes into department 0.
                        If (m_DepartmentsCount > 0) Then
                            intDept = CType(dbEntry.Value, DataRow).Item("DeptNo")
                        Else
                            intDept = 0
                        End If

                        ' Only the codes D3 and D4 are replaced, by F40 and F60. Every other code,
                        ' including its original padding, is copied as it is.
                        strTaxCode = CType(dbEntry.Value, DataRow).Item("TaxCode")
                        If strTaxCode.Trim = "D3" Then
                            strTaxCode = "F40"
                        ElseIf strTaxCode.Trim = "D4" Then
                            strTaxCode = "F60"
                        End If

                        strSconNo = CType(dbEntry.Value, DataRow).Item("SconNO")

                        ' Any HoldPay value other than "N" sets the current pay frequency to "H"
                        ' instead of the employee's normal frequency.
                        If CType(dbEntry.Value, DataRow).Item("HoldPay").ToString = "N" Then strNextPayrollFrequency = strPayrollFrequency Else strNextPayrollFrequency = "H"

                        ' Several source methods share code "2", so Giro, BACS and SAGE credit
                        ' transfer are all imported as the same payment method. Any other code,
                        ' blank included, gives no payment method.
                        strNextPayMethod = ""
                        Select Case CType(dbEntry.Value, DataRow).Item("PayMeth").ToString
                            Case "C" 'Cheque
                                strNextPayMethod = "1"
                            Case "Q" 'SAGE with Cheque
                                strNextPayMethod = "3"
                            Case "G" 'Giro
                                strNextPayMethod = "2"
                            Case "B" 'BACS
                                strNextPayMethod = "2"
                            Case "A" 'SAGE with a credit transfer
                                strNextPayMethod = "2"
                            Case "X" 'Cash
                                strNextPayMethod = "4"
                        End Select

                        ' The building-society reference from NewBOBSAcno is kept only for payment
                        ' method "2", and it is written to BankSpare1.
                        If strNextPayMethod = "2" Then
                            strBACSPayref = CType(dbEntry.Value, DataRow).Item("NewBOBSAcno").ToString
                        Else
                            strBACSPayref = ""
                        End If

                        ' Bdate, Jdate and Ldate feed the DOB, StartDate and FinishDate columns in
                        ' that order.
                        strDOB = CType(dbEntry.Value, DataRow).Item("Bdate").ToString
                        strStartDate = CType(dbEntry.Value, DataRow).Item("Jdate").ToString
                        strFinishDate = CType(dbEntry.Value, DataRow).Item("Ldate").ToString

                        ' Characters 1–4, then 5–6, then 7–8 are joined with dashes, so an
                        ' eight-character year-month-day value becomes year-month-day, which the
                        ' Date column reads the same in any culture. A blank value becomes Nothing,
                        ' and a non-blank value shorter than eight characters makes Substring throw.
                        If Not strDOB.Trim = "" Then
                            strDOB = String.Concat(strDOB.Substring(0, 4), "-", strDOB.Substring(4, 2), "-", strDOB.Substring(6, 2))
                        Else
                            strDOB = Nothing
                        End If

                        If Not strStartDate.Trim = "" Then
                            strStartDate = String.Concat(strStartDate.Substring(0, 4), "-", strStartDate.Substring(4, 2), "-", strStartDate.Substring(6, 2))
                        Else
                            strStartDate = Nothing
                        End If

                        If Not strFinishDate.Trim = "" Then
                            strFinishDate = String.Concat(strFinishDate.Substring(0, 4), "-", strFinishDate.Substring(4, 2), "-", strFinishDate.Substring(6, 2))
                        Else
                            strFinishDate = Nothing
                        End If

                        ' The previous leaving date is reformatted in the same way, for
                        ' P45PrevLeft.
                        strPrvLeftDate = CType(dbEntry.Value, DataRow).Item("PrevLDate").ToString
                        If Not strPrvLeftDate.Trim = "" Then
                            strPrvLeftDate = String.Concat(strPrvLeftDate.Substring(0, 4), "-", strPrvLeftDate.Substring(4, 2), "-", strPrvLeftDate.Substring(6, 2))
                        Else
                            strPrvLeftDate = Nothing
                        End If

                        ' The pension start date is reformatted in the same way, for
                        ' P46PenPensionStartDate.
                        strPensionStartDate = CType(dbEntry.Value, DataRow).Item("P46PenDatePensionStarted").ToString
                        If Not strPensionStartDate.Trim = "" Then
                            strPensionStartDate = String.Concat(strPensionStartDate.Substring(0, 4), "-", strPensionStartDate.Substring(4, 2), "-", strPensionStartDate.Substring(6, 2))
                        Else
                            strPensionStartDate = Nothing
                        End If

                        strPrvTaxCode = CType(dbEntry.Value, DataRow).Item("PrevTaxCode").ToString
                        ' When PrevWeek1Basis is "True", the trimmed previous tax code gets an "X"
                        ' suffix, so "1250L" becomes "1250LX".
                        If CType(dbEntry.Value, DataRow).Item("PrevWeek1Basis").ToString = "True" Then strPrvTaxCode = strPrvTaxCode.Trim + "X"
                        strPrvPeriod = CType(dbEntry.Value, DataRow).Item("PrevPeriod").ToString
                        ' The previous period becomes "M" or "W" followed by the period number, so
                        ' Month and 6 give "M6". Any non-blank value other than "MONTH" counts as
                        ' weekly. A blank period stays blank.
                        If Not strPrvPeriod.Trim = "" Then
                            If strPrvPeriod.ToUpper = "MONTH" Then
                                strPrvPeriod = "M" + CType(dbEntry.Value, DataRow).Item("PrevPeriodNo").ToString
                            Else
                                strPrvPeriod = "W" + CType(dbEntry.Value, DataRow).Item("PrevPeriodNo").ToString
                            End If
                        End If

                        ' P45Type is set to "7" only when a previous tax code exists. Without one
                        ' it is left empty.
                        If Not strPrvTaxCode.Trim = "" Then
                            strP45Type = "7"
                        Else
                            strP45Type = ""
                        End If

                        decRTIBenTaxedViaPayYTD = CType(dbEntry.Value, DataRow).Item("RTIBenTaxedViaPayYTD")
                        decRTIPenContPAIDYTD = CType(dbEntry.Value, DataRow).Item("RTIPenContPAIDYTD")
                        decRTIPenContNOTPAIDYTD = CType(dbEntry.Value, DataRow).Item("RTIPenContNOTPAIDYTD")

                        ' The student-loan fields are reset for every employee, so anyone without
                        ' a type 1 attachment is imported with no loan, not engaged, and no end
                        ' date.
                        strStudentLoanEndDate = ""
                        sintStudentLoanEngaged = 0
                        decStudentLoanYTD = 0.0#
                        If AttachmentsTable.Count > 0 Then
                            If AttachmentsTable.Contains((lngEmpNo.ToString)) Then
                                Dim intAttachType As Short
                                ' Only attachment type 1 is handled. Status "A", in any letter
                                ' case, marks the loan as engaged (1), and its deduction to date
                                ' and end date are carried into the row.
                                intAttachType = CShort(AttachmentsTableRow(lngEmpNo.ToString).Item("Type"))
                                Select Case intAttachType
                                    Case 1 'Student Loan Borrower
                                        If CStr(AttachmentsTableRow(lngEmpNo.ToString).Item("Status")).ToUpper = "A" Then
                                            sintStudentLoanEngaged = 1
                                        Else
                                            sintStudentLoanEngaged = 0
                                        End If
                                        decStudentLoanYTD = CDec(AttachmentsTableRow(lngEmpNo.ToString).Item("AmtDedYTD"))
                                        strStudentLoanEndDate = AttachmentsTableRow(lngEmpNo.ToString).Item("EndDate").ToString
                                End Select
                            End If
                        End If
                        ' The loan end date is reformatted in the same way as the other dates,
                        ' becoming year-month-day, or Nothing when it is blank.
                        If Trim(strStudentLoanEndDate) <> "" Then
                            strStudentLoanEndDate = String.Concat(strStudentLoanEndDate.Substring(0, 4), "-", strStudentLoanEndDate.Substring(4, 2), "-", strStudentLoanEndDate.Substring(6, 2))
                        Else
                            strStudentLoanEndDate = Nothing
                        End If

                        strEMailAddress = CType(dbEntry.Value, DataRow).Item("EMailAddress").ToString

                    Catch ex As Exception
                        ' The employee's row is not built from values half read, and partly
                        ' left from the previous employee.
                        ExceptionLogger.LogException(ex)
                        blnOK = False
                        Continue For
                    End Try

                    ' Position 0 holds "1", and positions 1 to 7 stand for Sunday to Saturday.
                    ' Each qualifying day's space is replaced with "Y", so Monday and Wednesday
                    ' give "1 Y Y   ".
                    strSSPQualifyingPattern = "1       "
                    ' A failure while reading the pattern is logged, and the row keeps whatever
                    ' days were already marked.
                    Try
                        If QualifyingPatternTable.ContainsKey(lngEmpNo.ToString) Then
                            If QualifyingPatternTableRow(lngEmpNo.ToString)("Sunday") Then strSSPQualifyingPattern = strSSPQualifyingPattern.Substring(0, 1) + "Y" + strSSPQualifyingPattern.Substring(2)
                            If QualifyingPatternTableRow(lngEmpNo.ToString)("Monday") Then strSSPQualifyingPattern = strSSPQualifyingPattern.Substring(0, 2) + "Y" + strSSPQualifyingPattern.Substring(3)
                            If QualifyingPatternTableRow(lngEmpNo.ToString)("Tuesday") Then strSSPQualifyingPattern = strSSPQualifyingPattern.Substring(0, 3) + "Y" + strSSPQualifyingPattern.Substring(4)
                            If QualifyingPatternTableRow(lngEmpNo.ToString)("Wednesday") Then strSSPQualifyingPattern = strSSPQualifyingPattern.Substring(0, 4) + "Y" + strSSPQualifyingPattern.Substring(5)
                            If QualifyingPatternTableRow(lngEmpNo.ToString)("Thursday") Then strSSPQualifyingPattern = strSSPQualifyingPattern.Substring(0, 5) + "Y" + strSSPQualifyingPattern.Substring(6)
                            If QualifyingPatternTableRow(lngEmpNo.ToString)("Friday") Then strSSPQualifyingPattern = strSSPQualifyingPattern.Substring(0, 6) + "Y" + strSSPQualifyingPattern.Substring(7)
                            If QualifyingPatternTableRow(lngEmpNo.ToString)("Saturday") Then strSSPQualifyingPattern = strSSPQualifyingPattern.Substring(0, 7) + "Y"
                        End If
                    Catch ex As Exception
                        ExceptionLogger.LogException(ex)
                        blnOK = False
                    End Try
                    ' When no day was marked, or the employee has no pattern row, the default "1
                    ' YYYYY " is used. This marks Monday to Friday.
                    If strSSPQualifyingPattern.EndsWith("       ") Then strSSPQualifyingPattern = "1 YYYYY "

                    ' NI year-to-date figures are taken only when NILettP1 is blank. Earnings1DTD
                    ' comes from the NI earnings lookup, or 0 when there is no entry. With a
                    ' letter present, every NI figure is 0.
                    If CType(dbEntry.Value, DataRow).Item("NILettP1").ToString.Trim.Length = 0 Then
                        decEETDP1 = CType(dbEntry.Value, DataRow).Item("NIEETD")
                        decNIRTDP1 = CType(dbEntry.Value, DataRow).Item("NIERTD")
                        decNI1ATDP1 = CType(dbEntry.Value, DataRow).Item("NI1ATD")
                        decNI1BTDP1 = CType(dbEntry.Value, DataRow).Item("NI1BTD")
                        decNI1CTDP1 = CType(dbEntry.Value, DataRow).Item("NI1CTD")
                        If NIEarningsTable.ContainsKey(lngEmpNo.ToString) Then
                            decNI1D = CDec(NIEarningsTableRow(lngEmpNo.ToString).Item("Earnings1DTD"))
                        Else
                            decNI1D = 0.0#
                        End If
                        ' NI1FTD and NI1GTD are not written on their own. They are subtracted from
                        ' the employee and employer NI totals in the row, so an employee NI of 500
                        ' with an NI1FTD of 50 gives 450.
                        decNI1F = CType(dbEntry.Value, DataRow).Item("NI1FTD")
                        decNI1G = CType(dbEntry.Value, DataRow).Item("NI1GTD")
                    Else
                        decEETDP1 = 0.0#
                        decNIRTDP1 = 0.0#
                        decNI1ATDP1 = 0.0#
                        decNI1BTDP1 = 0.0#
                        decNI1CTDP1 = 0.0#
                        decNI1D = 0.0#
                        decNI1F = 0.0#
                        decNI1G = 0.0#
                    End If

                    ' For an employee still in the payments table, every NI, taxable pay, tax,
                    ' NIable pay and student loan figure to date is zeroed. Only employees absent
                    ' from that table keep the figures worked out above.
                    If blnTerminated Then
                        decEETDP1 = 0.0#
                        decNI1F = 0.0#
                        decNIRTDP1 = 0.0#
                        decNI1G = 0.0#
                        decNI1ATDP1 = 0.0#
                        decNI1BTDP1 = 0.0#
                        decNI1CTDP1 = 0.0#
                        decNI1D = 0.0#
                        decPrvTDPayForm3 = 0.0#
                        decPrvTD_TaxForm3 = 0.0#
                        decPrvTDNIPayForm3 = 0.0#
                        decStudentLoanYTD = 0.0#
                    End If
                    Dim strp46NCode As String = ""
                    Dim strP46ExpatSection As String = ""
                    strp46NCode = CType(dbEntry.Value, DataRow).Item("P46Statement").ToString
                    ' A statement letter from A to D goes to P46ExpatSection when LastIYMOption is
                    ' 5, and P46Section is left blank. Otherwise the letter stays in P46Section.
                    ' Any other value leaves both fields empty.
                    Select Case strp46NCode
                        Case "A", "B", "C", "D"
                            If (GetSafeInt(CType(dbEntry.Value, DataRow).Item("LastIYMOption"))) = 5 Then strP46ExpatSection = strp46NCode : strp46NCode = "" Else strp46NCode = strp46NCode
                        Case Else
                            strp46NCode = ""
                    End Select

                    Dim intTrvCommType As Integer

                    ' The trivial commutation values are read through the GetSafe helpers and
                    ' written as they are returned.
                    intTrvCommType = GetSafeInt(CType(dbEntry.Value, DataRow).Item("TrvCommOption"))

                    Dim decTrvCommValue As Decimal
                    decTrvCommValue = GetSafeDecimal(CType(dbEntry.Value, DataRow).Item("TrvCommPayAmt"))

                    Dim blnTrvCommSent As Boolean
                    blnTrvCommSent = GetSafeBoolean(CType(dbEntry.Value, DataRow).Item("TrvCommSent"))

                    Try
                        Dim intPAEWorkerStatus As Integer
                        ' This and the following pension lookups sit inside this employee's Try.
                        ' If one throws, as it does for an employee with no pension row, only
                        ' this employee is skipped; it is logged and the result is False.
                        intPAEWorkerStatus = GetSafeInt(EmployeeWPRTableRow(lngEmpNo.ToString).Item("WPRPensionWorkerStatus"))

                        Dim booPAEMemberOfQs As Boolean
                        booPAEMemberOfQs = GetSafeBoolean(EmployeeWPRTableRow(lngEmpNo.ToString).Item("WPRPensionMemberofQualifying"))

                        Dim blnPAEWorksOutsideUK As Boolean
                        blnPAEWorksOutsideUK = GetSafeBoolean(EmployeeWPRTableRow(lngEmpNo.ToString).Item("WPRPensionWorksOutsideUK"))

                        Dim intPAEFundNo As Integer
                        intPAEFundNo = GetSafeInt(EmployeeWPRTableRow(lngEmpNo.ToString).Item("WPRPensionFund"))

                        ' A fund number of -1 is imported as 0. The NEST group and pay source get the
                        ' same mapping of -1 to 0 in the row values.
                        If intPAEFundNo = -1 Then intPAEFundNo = 0

                        Dim dtmPAEDate As Date
                        dtmPAEDate = GetSafeDateTime(EmployeeWPRTableRow(lngEmpNo.ToString).Item("WPRPensionAEDate"))

                        Dim dtmPAEPostponementDate As Date
                        dtmPAEPostponementDate = GetSafeDateTime(EmployeeWPRTableRow(lngEmpNo.ToString).Item("WPRPensionPostponementDate"))

                        Dim dtmPAEOptInDate As Date
                        dtmPAEOptInDate = GetSafeDateTime(EmployeeWPRTableRow(lngEmpNo.ToString).Item("WPRPensionOptInDate"))

                        Dim dtmPAEOptOutDate As Date
                        dtmPAEOptOutDate = GetSafeDateTime(EmployeeWPRTableRow(lngEmpNo.ToString).Item("WPRPensionOptOutDate"))

                        Dim strPAEOptOutRef As String
                        strPAEOptOutRef = GetSafeString(EmployeeWPRTableRow(lngEmpNo.ToString).Item("WPRPensionOptOutRef"))

                        Dim dtmPAEPensionInfoProvided As Date
                        dtmPAEPensionInfoProvided = GetSafeDateTime(EmployeeWPRTableRow(lngEmpNo.ToString).Item("WPRPensionInfoProvided"))

                        Dim intNESTGroup As Integer
                        ' Convert.ToInt32 throws on a null (DBNull) value, and that failure skips
                        ' this employee in the same way as the lookups above.
                        intNESTGroup = Convert.ToInt32(EmployeeWPRTableRow(lngEmpNo.ToString).Item("WPRNestGroup"))

                        Dim dtmNESTDateGroupChanged As Date
                        dtmNESTDateGroupChanged = GetSafeDateTime(EmployeeWPRTableRow(lngEmpNo.ToString).Item("WPRNestGroupChanged"))

                        Dim intNESTPaySource As Integer
                        intNESTPaySource = Convert.ToInt32(EmployeeWPRTableRow(lngEmpNo.ToString).Item("WPRNestPaymentSource"))

                        Dim booNESTNoNINum As Boolean
                        booNESTNoNINum = GetSafeBoolean(EmployeeWPRTableRow(lngEmpNo.ToString).Item("WPRNestOverseasNational"))

                        Dim dtmNESTDatePaySourceChanged As Date
                        dtmNESTDatePaySourceChanged = GetSafeDateTime(EmployeeWPRTableRow(lngEmpNo.ToString).Item("WPRNestPaymentSourceChanged"))

                        Dim strP46Country As String
                        strP46Country = GetSafeString(EmployeeWPRTableRow(lngEmpNo.ToString).Item("Country"))

                        Dim dtmRTIFPSLeaveDate As Date

                        ' The leaving date and the two expat flags come from the employee row itself,
                        ' not from the pension lookup.
                        dtmRTIFPSLeaveDate = GetSafeDateTime(CType(dbEntry.Value, DataRow).Item("RTIFPSLeavingDate"))

                        blnP46ExpatEEACit = GetSafeBoolean(CType(dbEntry.Value, DataRow).Item("P46ExpatEEA"))
                        blnP46Expatepm6Status = GetSafeBoolean(CType(dbEntry.Value, DataRow).Item("P46ExpatEPM6"))

                        ' Values are placed by position in the column order set above. The table
                        ' converts each value to its column type, so a string such as LastPayRun
                        ' must be a valid Integer. Passing False leaves the rows in the Added
                        ' state. A lookup or conversion failure skips this employee and is logged.
                        .LoadDataRow( _
                             New Object() _
                             {lngEmpNo,
                              strEmpCode,
                              strBankSortCode,
                              strBankActNo,
                              strBankActName,
                              1,
                              decBACSCurrentSalary,
                              strLastPayRun,
                              strLastPayRun,
                              strLastPayRun,
                              CType(dbEntry.Value, DataRow).Item("NILett"),
                              decEETDP1 - decNI1F,
                              decNIRTDP1 - decNI1G,
                              decNI1ATDP1,
                              decNI1BTDP1,
                              decNI1CTDP1,
                              decNI1D,
                              strActiveStatus,
                              sblnNewEmployee,
                              sblnMaleEmployee,
                              strSconNo,
                              strMarStat,
                              strNextPayrollFrequency,
                              strNextPayMethod,
                              strDOB,
                              strStartDate,
                              strFinishDate,
                              strSSPQualifyingPattern,
                              1,
                              1,
                              decStudentLoanYTD,
                              strStudentLoanEndDate,
                              sintStudentLoanEngaged,
                              strBoSAcNo,
                              intDept,
                              decPrvTDPayForm3,
                              decPrvTD_TaxForm3,
                              decPrvTDNIPayForm3,
                              "",
                              "D",
                              1,
                              "",
                              strDirectorPeriod,
                              strTaxCode,
                              strBACSPayref,
                              strP45Type,
                              CType(dbEntry.Value, DataRow).Item("PrevOfficeNo"),
                              CType(dbEntry.Value, DataRow).Item("PrevOfficeRef"),
                              CType(dbEntry.Value, DataRow).Item("P46PenPreviousEmployerName"),
                              strPrvLeftDate,
                              strPrvTaxCode,
                              strPrvPeriod,
                              strPensionStartDate,
                              CType(dbEntry.Value, DataRow).Item("P46PenAnnualPension"),
                              CType(dbEntry.Value, DataRow).Item("P46PenRecentlyBereaved"),
                              strp46NCode,
                              intTrvCommType,
                              decTrvCommValue,
                              blnTrvCommSent,
                              intPAEWorkerStatus,
                              booPAEMemberOfQs,
                              blnPAEWorksOutsideUK,
                              intPAEFundNo,
                              dtmPAEDate,
                              dtmPAEPostponementDate,
                              dtmPAEOptInDate,
                              dtmPAEOptOutDate,
                              strPAEOptOutRef,
                              dtmPAEPensionInfoProvided,
                              IIf(intNESTGroup = -1, 0, intNESTGroup),
                              dtmNESTDateGroupChanged,
                              IIf(intNESTPaySource = -1, 0, intNESTPaySource),
                              booNESTNoNINum,
                              dtmNESTDatePaySourceChanged,
                              strP46Country,
                              dtmRTIFPSLeaveDate,
                              strP46ExpatSection,
                              blnP46ExpatEEACit,
                              blnP46Expatepm6Status,
                              sblnAltDir,
                              sblnNormalDir,
                              strEMailAddress
                             }, False)
                    Catch ex As Exception
                        ExceptionLogger.LogException(ex)
                        blnOK = False
                    End Try

                Next
            End With

            'write employee header data to database
            Dim dbinput As DAL.InputData = m_DALService.InputData
            ' The employee number of each row is recorded before the EmployeeNo column is dropped.
            ' The list index matches the row index in the copied table.
            Dim listEmployeebToDb As ArrayList = New ArrayList
            Try
                dbinput.DataTable = New DataTable
                ' The database input works on its own copy of the built table, so later changes to
                ' dbinput.DataTable do not affect dtDBEmployees.
                dbinput.DataTable = dtDBEmployees.Copy
                dbinput.DataRequirement = MEP
                dbinput.Company = m_Company
                For index As Integer = 0 To dbinput.DataTable.Rows.Count - 1
                    listEmployeebToDb.Add(dbinput.DataTable.Rows.Item(index).Item("EmployeeNo"))
                Next


            Catch ex As Exception
                ExceptionLogger.LogException(ex)
                blnOK = False
            End Try

            ' EmployeeNo is removed from the data columns, and the number is sent only as the
            ' criterion of each row's write.
            dbinput.DataTable.Columns.Remove("EmployeeNo")
            For index As Integer = 0 To dbinput.DataTable.Rows.Count - 1
                Try
                    ' Each row becomes the DAL's current row, and ProcessData is called once per
                    ' employee.
                    m_DALService.CurrentRow = dbinput.DataTable.Rows(index)
                    With m_DALService.InputData
                        ' The criteria list is created once and then cleared for each row, so it
                        ' always holds exactly one value: the employee number in double quotes.
                        ' For example, employee 42 is sent as "42" with its quote marks.
                        If .CriteriaValues Is Nothing Then
                            .CriteriaValues = New ArrayList
                        Else
                            .CriteriaValues.Clear()
                        End If
                        .CriteriaValues.Add("""" & listEmployeebToDb(index).ToString & """")
                    End With
                    m_DALService.ProcessData()


                Catch ex As Exception
                    ' A failed write is logged, and the loop moves on to the next employee instead
                    ' of stopping.
                    ExceptionLogger.LogException(ex)
                    blnOK = False
                End Try


            Next

        Catch ex As Exception
            ExceptionLogger.LogException(ex)
            blnOK = False
        End Try

        ' Returns False if any step logged an exception, even though the rows that succeeded have
        ' already been written.
        Return blnOK

    End Function
End Class
