Imports Brarozo.App.Conversion.Common
Imports Brarozo.App.Conversion.DAL
Imports Brarozo.App.Conversion.ExceptionHandler


Partial Public Class ComplexTypes
	Implements IFlow


#Region "Write IPP XML Data"

    ''' <summary>
    ''' Builds an in-memory table of import rows from EmployeePaymentsTable, one to four rows per
    ''' employee, then passes every row to m_DALService one at a time. Each employee is handled
    ''' inside its own Try, so an employee that raises is logged and skipped while the rest carry
    ''' on. The result is True only when no employee and not the write stage raised; otherwise it is
    ''' False, yet rows built for other employees are still written. As a side effect it resets and
    ''' rebuilds the class-level m_EmployersNIRunningTotal.
    ''' </summary>
    Private Function WriteIPPEmployeePayments() As Boolean
        ' Starts True and is only ever set to False, by the three Catch blocks below. Nothing sets
        ' it back, so a single failure anywhere decides the return value.
        Dim bCleanExit As Boolean = True ' Flag to denote clean exit

        ' Holds the source EmpNo only long enough to build sPayrollNo, then is overwritten with
        ' the EmployeeNo found in m_EmployeeIDs. That later value is the one written to every row
        ' and used in the student loan keys.
        Dim lngEmployeeNo As Long = 0             '  Employee No as used on the Employee Details Screen
        Dim iDepartmentNo As Int16                '  Optional If used of if Company Level =1	
        ' After padding and trimming this is the source EmpNo as plain text. It is the key for
        ' m_EmployeeIDs and NIEarningsTable and the EmpID value in the m_NIGrossTable filter, so
        ' all three must be keyed on the same number.
        Dim sPayrollNo As String = ""             '  LComm employee NI has to be letter or spaces so get data from the Departments Field
        ' Loaded into the DateTime column PayrollDate as a Date, so no culture reads it.
        Dim sTaxPeriodStartDate As Date           '  Tax year start date eg 06/04/2009
        Dim sEmploymentStatus As String = ""      '  1 = Ordinary, 3 = Opening Balance
        Dim sTaxCode As String = ""               '  Employee Tax Code on The Employee Defaults Screen
        Dim sPayFrequency As String = ""
        ' Filled from TaxPayTD alone, without the P45 figure, and written to GrossTaxableTP on the
        ' first row only; rows two to four carry 0 in that column.
        Dim dGrossTaxableTP As Decimal
        ' Filled from TaxTD alone and written to TaxPaidTP on the first row only; rows two to four
        ' carry 0 in that column.
        Dim dTaxPaidTP As Decimal
        ' True for every pay frequency except "M" in either case. It also decides the digit
        ' appended to the tax year in sPeriodDate.
        Dim bWeeklyPay As Boolean = False

        Dim drTempEmployeeRow As DataRow
        ' Rows of m_NIGrossTable for this employee and one NI letter, replaced by each Select
        ' call.
        Dim drNIDataRow As DataRow()

        Dim sPeriodDate As String = ""
        ' Double, because Val returns Double; period sums are built in Double and converted into
        ' the Decimal columns when a row is loaded.
        Dim dNIablePayThisPeriod As Double = 0
        Dim dPeriodNo As Double = 0
        ' Reset to 0 for each employee and then assigned inside the row loops. Its value
        ' therefore carries over from the last m_NIGrossTable row read across that employee's NI
        ' letters, oldest first, but never from another employee.
        Dim dPreviousPeriodNo As Double = 0       '  Period number of the last NI gross row processed

        ' Four-slot working arrays indexed 0 to 3, one slot per NI letter period, with the oldest
        ' letter in slot 0. The constructor argument is only an initial capacity; the setup loop
        ' below adds the four entries. Each slot in the other arrays belongs to the letter in the
        ' same slot here.
        Dim dNILettersThisRecord As New ArrayList(3)
        Dim dEmployeeNIAmounts As New ArrayList(3)
        Dim dEmployerNIAmounts As New ArrayList(3)
        ' dNI1A to dNI1D go straight into the NI earnings columns. dNI1F and dNI1G are never
        ' written themselves; they are subtracted from the employee and employer NI amounts of the
        ' same slot.
        Dim dNI1A As New ArrayList(3)              '  EMP Field
        Dim dNI1B As New ArrayList(3)              '  EMP Field
        Dim dNI1C As New ArrayList(3)              '  EMP Field
        Dim dNI1D As New ArrayList(3)              '  EMP Field
        Dim dNI1F As New ArrayList(3)              '  EMP Field
        Dim dNI1G As New ArrayList(3)              '  EMP Field
        ' Per-slot NIPay to-date value. Each row adds slots 0 up to its own slot, plus TaxPayP45,
        ' into GrossNIABLEYTD.
        Dim dValueForPeriod As New ArrayList(3)
        ' Per-slot total of NIPayTP read from m_NIGrossTable for that slot's letter; it becomes
        ' GrossNIableTP of the matching row.
        Dim dGrossNIableTP As New ArrayList(3)

        Dim dSWFCFHC As Decimal = 0
        Dim dSWFCAPP As Decimal = 0
        Dim dSWFCSMP As Decimal = 0

        ' Created here and never given a primary key, so LoadDataRow always appends a new row
        ' instead of updating one.
        Dim MyIPPDT As DataTable = New DataTable

        ' dGrossTaxableYTD holds TaxPayTD plus TaxPayP45 and goes to GrossTaxableYTD;
        ' dTaxPaidYTD holds TaxTD plus TaxP45 and goes to TaxPaidYTD. Both are the same on
        ' every row of one employee.
        Dim dGrossTaxableYTD As Decimal = 0
        Dim dTaxPaidYTD As Decimal = 0
        Dim dSL1 As Decimal = 0
        Dim dSL12 As Decimal = 0

        Dim iCounterA As Integer
        Dim iCounterB As Integer

        ' Value arrays for the up to four rows of one employee, one per NI letter slot, rebuilt
        ' for each employee before loading.
        Dim oPeriod1Row As Object()
        Dim oPeriod2Row As Object()
        Dim oPeriod3Row As Object()
        Dim oPeriod4Row As Object()

        Try
            ' IPP Data
            ' Create columns; each column is a matching pair of IPP, EMP columns
            With MyIPPDT

                ' Column order is a contract: LoadDataRow maps array values by position, so
                ' adding, removing or moving a column here needs the same change at the same place
                ' in all four object arrays below. Each array now holds 53 values, one per column.
                .Columns.Add("PayrunPeriodNo", GetType(Integer))      'D
                .Columns.Add("EmployeeNo", GetType(Integer))          'D
                .Columns.Add("WeeklyPay", GetType(Boolean))           'D
                .Columns.Add("PayrollDate", GetType(DateTime))        'D 
                .Columns.Add("PaidUpTo", GetType(Integer))            'D
                .Columns.Add("LastPaid", GetType(Integer))            'D
                .Columns.Add("HolidayValueYTD", GetType(Decimal))     'D
                ' Receives the letter of the slot the row was built from.
                .Columns.Add("NICode", GetType(String))               'D  
                .Columns.Add("EmployeeNIYTD", GetType(Decimal))       'D
                .Columns.Add("EmployerNIYTD", GetType(Decimal))       'D
                .Columns.Add("NIEarnings1AYTD", GetType(Decimal))     'D NI1A
                .Columns.Add("NIEarnings1BYTD", GetType(Decimal))     'D NI1B
                .Columns.Add("NIEarnings1CYTD", GetType(Decimal))     'D NI1C
                ' The NI1D figures come from NIEarningsTable, not from the payment row.
                .Columns.Add("NIEarnings1DYTD", GetType(Decimal))     'D NI1D (Total of D to G columns now) 
                ' NIPeriods and TaxPeriods are set to 1 on every row, as is WeeklyPayFrequency.
                .Columns.Add("NIPeriods", GetType(Int16))             'D
                .Columns.Add("TaxPeriods", GetType(Int16))            'D
                .Columns.Add("Director", GetType(Boolean))            'D
                .Columns.Add("TaxCode", GetType(String))              'D 
                .Columns.Add("DateStamp", GetType(DateTime))          'D
                .Columns.Add("WeeklyPayFrequency", GetType(Int16))    'D
                .Columns.Add("SCONNO", GetType(String))               'D
                ' GrossTaxableYTD holds taxable pay including P45. GrossNIABLEYTD holds the
                ' cumulative NIPay values of the slots plus TaxPayP45.
                .Columns.Add("GrossTaxableYTD", GetType(Decimal))     'D
                .Columns.Add("GrossNIABLEYTD", GetType(Decimal))      'D
                .Columns.Add("TaxPaidYTD", GetType(Decimal))          'D
                .Columns.Add("SSPYTD", GetType(Decimal))              'D
                .Columns.Add("SMPYTD", GetType(Decimal))              'D
                .Columns.Add("SPPYTD", GetType(Decimal))              'D
                .Columns.Add("SAPYTD", GetType(Decimal))              'D
                .Columns.Add("ASPPYTD", GetType(Decimal))             'D
                .Columns.Add("NetPayYTD", GetType(Decimal))           'D
                .Columns.Add("ActualPayYTD", GetType(Decimal))        'D
                .Columns.Add("Week1", GetType(Boolean))               'D
                .Columns.Add("SSPPatternWeekNo", GetType(Int16))      'D
                ' Loaded from the mapped Lstatus string ("1", "2" or "3"), which the DataTable
                ' converts to Byte.
                .Columns.Add("EmploymentStatus", GetType(Byte))       'D
                .Columns.Add("HolidayPeriod", GetType(String))        'D  
                .Columns.Add("NIEarnings1ATP", GetType(Decimal))      'D NI1A for this period
                .Columns.Add("NIEarnings1BTP", GetType(Decimal))      'D NI1B for this period
                .Columns.Add("NIEarnings1CTP", GetType(Decimal))      'D NI1C for this period
                .Columns.Add("NIEarnings1DTP", GetType(Decimal))      'D NI1A to NI1G for this period. Can be brought forward in the NILETT
                .Columns.Add("EmployeeNITP", GetType(Decimal))        'D
                .Columns.Add("EmployerNITP", GetType(Decimal))        'D
                .Columns.Add("GrossNIableTP", GetType(Decimal))       'D
                .Columns.Add("PreviousEmploymentGrossTaxable", GetType(Decimal)) 'D
                .Columns.Add("PreviousEmploymentTaxPaid", GetType(Decimal))     'D
                '----

                ' The Department Number
                .Columns.Add("DepartmentNo", GetType(Int16))      'D
                ' TaxPaidTP is filled from TaxTD and GrossTaxableTP from TaxPayTD. Both are set on
                ' the first row only, and the later rows carry 0.
                .Columns.Add("TaxPaidTP", GetType(Decimal))       'D
                .Columns.Add("GrossTaxableTP", GetType(Decimal))  'D
                '----

                ' NIC Category Letters Break-out
                .Columns.Add("RTIField60YTD", GetType(Decimal))     'D SWFCFHC
                .Columns.Add("RTIFIeld61YTD", GetType(Decimal))     'D SWFCAPP
                .Columns.Add("RTIField65YTD", GetType(Decimal))     'D SWFCSMP

                ' Student loan columns
                .Columns.Add("StudentLoanYTD", GetType(Decimal))      'D
                ' StudentLoanYTD gets dSL1 plus dSL12, SLYearToDate gets dSL1 and PGLYearToDate
                ' gets dSL12. All three are identical on every row of an employee.
                .Columns.Add("SLYearToDate", GetType(Decimal))        'D
                .Columns.Add("PGLYearToDate", GetType(Decimal))       'D

                .Rows.Clear()

                ' Set up the working arrays
                For iCounterA = 0 To 3
                    ' Adds the four slots once. The per-employee loop only overwrites them, so
                    ' they must exist before it runs. Letters start as "" and amounts as a boxed
                    ' Integer 0, which both Val and Convert.ToDecimal accept.
                    dNILettersThisRecord.Add("")
                    dEmployeeNIAmounts.Add(0)
                    dEmployerNIAmounts.Add(0)
                    dNI1A.Add(0)
                    dNI1B.Add(0)
                    dNI1C.Add(0)
                    dNI1D.Add(0)
                    dNI1F.Add(0)
                    dNI1G.Add(0)
                    dValueForPeriod.Add(0)
                    dGrossNIableTP.Add(0)
                Next

                ' Class-level total, reset once per call and then added to by each employee that
                ' reaches the end of its Try. An employee that fails earlier adds nothing.
                m_EmployersNIRunningTotal = 0
                ' Add to the IPP Dataset using columns from the appropriate corresponding tables
                For Each de As DictionaryEntry In EmployeePaymentsTable
                    ' Any exception from here on, such as a DBNull or wrongly typed column, a
                    ' failed cast or no match in m_EmployeeIDs, logs and abandons only the current
                    ' employee. Rows already loaded for that employee before the exception stay in
                    ' MyIPPDT and are written later.
                    Try

                        ' Clear out the working arrays 
                        For iCounterA = 0 To 3
                            ' Reset on every employee so a letter or amount left by the previous
                            ' employee cannot fill a slot this employee leaves unset. Whether rows
                            ' two to four are produced depends on the letters being blank here.
                            dNILettersThisRecord(iCounterA) = ""
                            dEmployeeNIAmounts(iCounterA) = 0
                            dEmployerNIAmounts(iCounterA) = 0
                            dNI1A(iCounterA) = 0
                            dNI1B(iCounterA) = 0
                            dNI1C(iCounterA) = 0
                            dNI1D(iCounterA) = 0
                            dNI1F(iCounterA) = 0
                            dNI1G(iCounterA) = 0
                            dValueForPeriod(iCounterA) = 0
                            dGrossNIableTP(iCounterA) = 0
                        Next
                        dPreviousPeriodNo = 0

                        ' Col1 is IPP employee number
                        lngEmployeeNo = CType(CType(de.Value, DataRow)("EmpNo"), Long)
                        sPayrollNo = "          "
                        ' Right-aligns EmpNo in the first four characters of a ten-space field.
                        ' Example: 42 has two digits, so it is inserted at index 2, Substring
                        ' keeps "  42      ", and every lookup then trims it back to "42". With
                        ' more than four digits the index goes negative, Insert throws, and the
                        ' Catch skips the employee.
                        sPayrollNo = sPayrollNo.Insert(4 - lngEmployeeNo.ToString.Length, lngEmployeeNo.ToString)
                        sPayrollNo = sPayrollNo.Substring(0, 10)
                        ' Rows.Find needs a primary key on m_EmployeeIDs and returns Nothing when
                        ' no row matches. In that case the next line throws and the employee is
                        ' skipped.
                        drTempEmployeeRow = m_EmployeeIDs.Rows.Find(sPayrollNo.Trim)
                        ' From here on lngEmployeeNo is the EmployeeNo from m_EmployeeIDs. Val of
                        ' text that does not start with a number gives 0.
                        lngEmployeeNo = CType(Val(drTempEmployeeRow("EmployeeNo").ToString), Long)  'This is the Micropay ID used previously in the XML

                        ' Col2 Pay frequency - anything other than monthly is treated as weekly
                        sPayFrequency = DirectCast(CType(de.Value, DataRow)("PayFreq"), String)

                        ' Example with m_TaxYear 2009: weekly gives "20090" and monthly "20091".
                        ' With the suffix "01" the first row's PayrunPeriodNo then becomes 2009001
                        ' or 2009101, and LastPaid, with suffix "00", becomes 2009000 or 2009100.
                        If sPayFrequency.ToUpper <> "M" Then
                            bWeeklyPay = True
                            sPeriodDate = m_TaxYear.ToString & "0"
                        Else
                            bWeeklyPay = False
                            sPeriodDate = m_TaxYear.ToString & "1"
                        End If

                        ' Col3 Tax year start
                        sTaxPeriodStartDate = New Date(m_TaxYear, 4, 6)

                        ' The employment status is taken from the leaver status.
                        ' IPP appears to only look at 1 (=ordinary) and 3(=opening balance) and 2(no info)
                        ' so we have moved the unclear 4, 5, 6 and 7 into 1. We think this is a safe bet.
                        sEmploymentStatus = CType(de.Value, DataRow)("Lstatus").ToString

                        ' "8" becomes "3", "9" becomes "2", and every other value, blank included,
                        ' becomes "1".
                        Select Case sEmploymentStatus
                            Case "8"
                                sEmploymentStatus = "3"
                            Case "9"
                                sEmploymentStatus = "2"
                            Case Else
                                sEmploymentStatus = "1"
                        End Select

                        ' DepartmentNo - if we have departments and employees can be in a department
                        ' then we populate this column from the department number
                        If m_DepartmentsCount > 0 Then
                            ' DirectCast needs DeptNo to be exactly Int16. When m_DepartmentsCount
                            ' is 0 the column is never read and every row gets department 0.
                            iDepartmentNo = DirectCast(CType(de.Value, DataRow)("DeptNo"), Int16)
                        Else
                            iDepartmentNo = 0
                        End If

                        ' Taxable pay to date including the previous employment
                        dGrossTaxableYTD = DirectCast(CType(de.Value, DataRow)("TaxPayTD"), Decimal)
                        ' Example: TaxPayTD 12000 and TaxPayP45 3000 give 15000, written to
                        ' GrossTaxableYTD on each row.
                        dGrossTaxableYTD = dGrossTaxableYTD + DirectCast(CType(de.Value, DataRow)("TaxPayP45"), Decimal)

                        ' Tax to date including the previous employment
                        dTaxPaidYTD = DirectCast(CType(de.Value, DataRow)("TaxTD"), Decimal)
                        ' Example: TaxTD 2000 and TaxP45 500 give 2500, written to TaxPaidYTD on
                        ' each row.
                        dTaxPaidYTD = dTaxPaidYTD + DirectCast(CType(de.Value, DataRow)("TaxP45"), Decimal)

                        ' These two keep only the current-employment figures, without P45, and
                        ' feed the first row's this-period tax columns.
                        dGrossTaxableTP = DirectCast(CType(de.Value, DataRow)("TaxPayTD"), Decimal)
                        dTaxPaidTP = DirectCast(CType(de.Value, DataRow)("TaxTD"), Decimal)

                        ' Col 16 tax code
                        sTaxCode = DirectCast(CType(de.Value, DataRow)("TaxCode"), String)

                        ' Reset for each employee so student loan amounts from the previous
                        ' employee are not reused when this one has none.
                        dSL1 = 0
                        dSL12 = 0
                        ' Keys are the m_EmployeeIDs number joined to "-1" or "-12"; for employee
                        ' 57 they are "57-1" and "57-12". A missing key leaves that amount at 0,
                        ' and AmtDedYTD must hold a Decimal.
                        If StudentLoanTable.Count > 0 Then
                            If StudentLoanTable.Contains(CStr(lngEmployeeNo) & "-1") = True Then
                                dSL1 = DirectCast(StudentLoanTableRow(CStr(lngEmployeeNo) & "-1")("AmtDedYTD"), Decimal)
                            End If

                            If StudentLoanTable.Contains(CStr(lngEmployeeNo) & "-12") = True Then
                                dSL12 = DirectCast(StudentLoanTableRow(CStr(lngEmployeeNo) & "-12")("AmtDedYTD"), Decimal)
                            End If
                        End If

                        ' Amend the Tax Code if it is D3 or D4 as this code does not exist in IPP
                        If sTaxCode.Trim = "D3" Then
                            ' The comparison uses the trimmed code, so " D3" also matches. D3
                            ' becomes F40 and D4 becomes F60; any other code keeps its original,
                            ' untrimmed text.
                            sTaxCode = "F40"
                        ElseIf sTaxCode.Trim = "D4" Then
                            sTaxCode = "F60"
                        End If

                        ' Break down and enter relevant NILetter related contents into each period of the 
                        ' IPP equivalent row. Period information is brought forward until
                        ' superceded by the next
                        If CType(de.Value, DataRow)("NILettP3").ToString.Trim <> "" Then  ' Is the 3rd in the Quarter
                            ' For the first NI letter
                            dNILettersThisRecord(0) = CType(de.Value, DataRow)("NILettP3")
                            ' Used when NILettP3 is set, meaning four letter periods: P3 (oldest)
                            ' in slot 0, P2 in slot 1, P1 in slot 2 and the current NILett in slot
                            ' 3. NILettP2 and NILettP1 are copied as they are, even when blank,
                            ' and a blank letter means that slot gets no row of its own.
                            dEmployeeNIAmounts(0) = CType(de.Value, DataRow)("NIEETDP3")
                            dEmployerNIAmounts(0) = CType(de.Value, DataRow)("NIERTDP3")
                            dNI1A(0) = CType(de.Value, DataRow)("NI1ATDP3")
                            dNI1B(0) = CType(de.Value, DataRow)("NI1BTDP3")
                            dNI1C(0) = CType(de.Value, DataRow)("NI1CTDP3")
                            ' NI1D is read from NIEarningsTable under the trimmed payroll number,
                            ' using the column for that letter period (P3Earnings1DTD here). An
                            ' employee absent from that table gets 0 in every slot.
                            If NIEarningsTable.ContainsKey(sPayrollNo.Trim) = True Then
                                dNI1D(0) = DirectCast(NIEarningsTableRow(sPayrollNo.Trim)("P3Earnings1DTD"), Decimal)
                            Else
                                dNI1D(0) = 0
                            End If
                            dNI1F(0) = CType(de.Value, DataRow)("NI1FTDP3")
                            dNI1G(0) = CType(de.Value, DataRow)("NI1GTDP3")
                            ' NIPayTDP3 is this slot's share of GrossNIABLEYTD on rows built from
                            ' it and from later slots.
                            dValueForPeriod(0) = CType(de.Value, DataRow)("NIPayTDP3")

                            ' For the second NI letter
                            dNILettersThisRecord(1) = CType(de.Value, DataRow)("NILettP2")
                            dEmployeeNIAmounts(1) = CType(de.Value, DataRow)("NIEETDP2")
                            dEmployerNIAmounts(1) = CType(de.Value, DataRow)("NIERTDP2")
                            dNI1A(1) = CType(de.Value, DataRow)("NI1ATDP2")
                            dNI1B(1) = CType(de.Value, DataRow)("NI1BTDP2")
                            dNI1C(1) = CType(de.Value, DataRow)("NI1CTDP2")
                            If NIEarningsTable.ContainsKey(sPayrollNo.Trim) = True Then
                                dNI1D(1) = DirectCast(NIEarningsTableRow(sPayrollNo.Trim)("P2Earnings1DTD"), Decimal)
                            Else
                                dNI1D(1) = 0
                            End If
                            dNI1F(1) = CType(de.Value, DataRow)("NI1FTDP2")
                            dNI1G(1) = CType(de.Value, DataRow)("NI1GTDP2")
                            dValueForPeriod(1) = CType(de.Value, DataRow)("NIPayTDP2")

                            ' For the third NI letter
                            dNILettersThisRecord(2) = CType(de.Value, DataRow)("NILettP1")
                            dEmployeeNIAmounts(2) = CType(de.Value, DataRow)("NIEETDP1")
                            dEmployerNIAmounts(2) = CType(de.Value, DataRow)("NIERTDP1")
                            dNI1A(2) = CType(de.Value, DataRow)("NI1ATDP1")
                            dNI1B(2) = CType(de.Value, DataRow)("NI1BTDP1")
                            dNI1C(2) = CType(de.Value, DataRow)("NI1CTDP1")
                            If NIEarningsTable.ContainsKey(sPayrollNo.Trim) = True Then
                                dNI1D(2) = DirectCast(NIEarningsTableRow(sPayrollNo.Trim)("P1Earnings1DTD"), Decimal)
                            Else
                                dNI1D(2) = 0
                            End If
                            dNI1F(2) = CType(de.Value, DataRow)("NI1FTDP1")
                            dNI1G(2) = CType(de.Value, DataRow)("NI1GTDP1")
                            dValueForPeriod(2) = CType(de.Value, DataRow)("NIPayTDP1")

                            ' For the current NI letter
                            dNILettersThisRecord(3) = CType(de.Value, DataRow)("NILett")
                            ' The current NILett and its to-date figures always go in the highest
                            ' slot the branch uses; here that is slot 3.
                            dEmployeeNIAmounts(3) = CType(de.Value, DataRow)("NIEETD")
                            dEmployerNIAmounts(3) = CType(de.Value, DataRow)("NIERTD")
                            dNI1A(3) = CType(de.Value, DataRow)("NI1ATD")
                            dNI1B(3) = CType(de.Value, DataRow)("NI1BTD")
                            dNI1C(3) = CType(de.Value, DataRow)("NI1CTD")
                            ' The current letter's NI1D uses Earnings1DTD with no prefix, the same
                            ' column used for slot 0 when only the current letter exists.
                            If NIEarningsTable.ContainsKey(sPayrollNo.Trim) = True Then
                                dNI1D(3) = DirectCast(NIEarningsTableRow(sPayrollNo.Trim)("Earnings1DTD"), Decimal)
                            Else
                                dNI1D(3) = 0
                            End If
                            dNI1F(3) = CType(de.Value, DataRow)("NI1FTD")
                            dNI1G(3) = CType(de.Value, DataRow)("NI1GTD")
                            dValueForPeriod(3) = CType(de.Value, DataRow)("NIPayTD")

                            ' Now we have to Calculate the accruals for each of the periods

                            For iNILettCounter As Integer = 0 To 3

                                dNIablePayThisPeriod = 0.0 ' Initialize the Period 
                                dPeriodNo = 0

                                ' Get the individual DataRows in the NIGrossTable for the EmpID and the correct NILett
                                drNIDataRow = m_NIGrossTable.Select("EmpID = " & sPayrollNo.Trim & " AND NILett = '" & dNILettersThisRecord(iNILettCounter).ToString & "'")

                                ' Adds up NIPayTP over every m_NIGrossTable row for this employee
                                ' and letter. The filter compares EmpID unquoted with the trimmed
                                ' payroll number and uses the letter untrimmed inside quotes, so
                                ' it must equal the stored NILett exactly. With no matching rows
                                ' the slot's total stays 0.
                                For iRowNo As Integer = 0 To drNIDataRow.Length - 1
                                    ' Get value for period and put in indexed array
                                    dPeriodNo = Val(drNIDataRow(iRowNo)("Prd").ToString)
                                    ' Director must be a Boolean column. For directors, NIPayTP is
                                    ' multiplied by the gap in period number since the previous
                                    ' row read. Example: previous period 3, Prd 6 and NIPayTP 200
                                    ' give 600, while a previous value of 0 multiplies by Prd
                                    ' itself. Non-directors use NIPayTP unchanged.
                                    If DirectCast(CType(de.Value, DataRow)("Director"), Boolean) = True Then
                                        ' Compute the number of periods elapsed since the last Gross NIABLE YTD
                                        ' Then extrapolate for this elapsed time
                                        dNIablePayThisPeriod = Val(drNIDataRow(iRowNo)("NIPayTP").ToString) * (dPeriodNo - dPreviousPeriodNo)
                                    Else
                                        dNIablePayThisPeriod = Val(drNIDataRow(iRowNo)("NIPayTP").ToString)
                                    End If

                                    ' Val reads the slot's running total, 0 or an earlier Double,
                                    ' before this row's pay is added to it.
                                    dGrossNIableTP(iNILettCounter) = Val(dGrossNIableTP(iNILettCounter)) + dNIablePayThisPeriod
                                    ' Remembered for the director gap on the next row, whichever
                                    ' of this employee's letters that row belongs to. Rows are
                                    ' taken in the order Select returns them.
                                    dPreviousPeriodNo = Val(drNIDataRow(iRowNo)("Prd").ToString)
                                Next
                            Next

                        ElseIf CType(de.Value, DataRow)("NILettP2").ToString.Trim <> "" Then '  employee was 1st or 2nd not 3rd
                            ' For the first NI letter
                            dNILettersThisRecord(0) = CType(de.Value, DataRow)("NILettP2")
                            ' Used when NILettP2 is set but NILettP3 is blank: P2 goes in slot 0,
                            ' P1 in slot 1 and the current NILett in slot 2. Slot 3 stays blank,
                            ' so at most three rows are produced.
                            dEmployeeNIAmounts(0) = CType(de.Value, DataRow)("NIEETDP2")
                            dEmployerNIAmounts(0) = CType(de.Value, DataRow)("NIERTDP2")
                            dNI1A(0) = CType(de.Value, DataRow)("NI1ATDP2")
                            dNI1B(0) = CType(de.Value, DataRow)("NI1BTDP2")
                            dNI1C(0) = CType(de.Value, DataRow)("NI1CTDP2")
                            If NIEarningsTable.ContainsKey(sPayrollNo.Trim) = True Then
                                dNI1D(0) = DirectCast(NIEarningsTableRow(sPayrollNo.Trim)("P2Earnings1DTD"), Decimal)
                            Else
                                dNI1D(0) = 0
                            End If
                            dNI1F(0) = CType(de.Value, DataRow)("NI1FTDP2")
                            dNI1G(0) = CType(de.Value, DataRow)("NI1GTDP2")
                            dValueForPeriod(0) = CType(de.Value, DataRow)("NIPayTDP2")

                            ' For the second NI letter
                            dNILettersThisRecord(1) = CType(de.Value, DataRow)("NILettP1")
                            dEmployeeNIAmounts(1) = CType(de.Value, DataRow)("NIEETDP1")
                            dEmployerNIAmounts(1) = CType(de.Value, DataRow)("NIERTDP1")
                            dNI1A(1) = CType(de.Value, DataRow)("NI1ATDP1")
                            dNI1B(1) = CType(de.Value, DataRow)("NI1BTDP1")
                            dNI1C(1) = CType(de.Value, DataRow)("NI1CTDP1")

                            If NIEarningsTable.ContainsKey(sPayrollNo.Trim) = True Then
                                dNI1D(1) = DirectCast(NIEarningsTableRow(sPayrollNo.Trim)("P1Earnings1DTD"), Decimal)
                            Else
                                dNI1D(1) = 0
                            End If

                            dNI1F(1) = CType(de.Value, DataRow)("NI1FTDP1")
                            dNI1G(1) = CType(de.Value, DataRow)("NI1GTDP1")
                            dValueForPeriod(1) = CType(de.Value, DataRow)("NIPayTDP1")

                            ' For the current NI letter
                            dNILettersThisRecord(2) = CType(de.Value, DataRow)("NILett")
                            dEmployeeNIAmounts(2) = CType(de.Value, DataRow)("NIEETD")
                            dEmployerNIAmounts(2) = CType(de.Value, DataRow)("NIERTD")
                            dNI1A(2) = CType(de.Value, DataRow)("NI1ATD")
                            dNI1B(2) = CType(de.Value, DataRow)("NI1BTD")
                            dNI1C(2) = CType(de.Value, DataRow)("NI1CTD")
                            If NIEarningsTable.ContainsKey(sPayrollNo.Trim) = True Then
                                dNI1D(2) = DirectCast(NIEarningsTableRow(sPayrollNo.Trim)("Earnings1DTD"), Decimal)
                            Else
                                dNI1D(2) = 0
                            End If

                            dNI1F(2) = CType(de.Value, DataRow)("NI1FTD")
                            dNI1G(2) = CType(de.Value, DataRow)("NI1GTD")
                            dValueForPeriod(2) = CType(de.Value, DataRow)("NIPayTD")

                            ' Now we have to Calculate the accruals for each of the periods
                            ' we are the 1st or 2nd NILETT

                            For iNILettCounter As Integer = 0 To 2

                                dNIablePayThisPeriod = 0.0 ' Initialize the Period 
                                dPeriodNo = 0

                                ' Get the individual DataRows in the NIGrossTable for the EmpID and the correct NILett
                                drNIDataRow = m_NIGrossTable.Select("EmpID = " & sPayrollNo.Trim & " AND NILett = '" & dNILettersThisRecord(iNILettCounter).ToString & "'")

                                ' Same period summing as the four-letter branch, over slots 0 to
                                ' 2.
                                For iRowNo As Integer = 0 To drNIDataRow.Length - 1
                                    ' Get value for period and put in indexed array
                                    dPeriodNo = Val(drNIDataRow(iRowNo)("Prd").ToString)
                                    If DirectCast(CType(de.Value, DataRow)("Director"), Boolean) = True Then
                                        ' Compute the number of periods elapsed since the last Gross NIABLE YTD
                                        ' Then extrapolate for this elapsed time
                                        dNIablePayThisPeriod = Val(drNIDataRow(iRowNo)("NIPayTP").ToString) * (dPeriodNo - dPreviousPeriodNo)
                                    Else
                                        dNIablePayThisPeriod = Val(drNIDataRow(iRowNo)("NIPayTP").ToString)
                                    End If

                                    dGrossNIableTP(iNILettCounter) = Val(dGrossNIableTP(iNILettCounter)) + dNIablePayThisPeriod
                                    dPreviousPeriodNo = Val(drNIDataRow(iRowNo)("Prd").ToString)
                                Next
                            Next
                        ElseIf CType(de.Value, DataRow)("NILettP1").ToString.Trim <> "" Then
                            ' For the first NI letter
                            dNILettersThisRecord(0) = CType(de.Value, DataRow)("NILettP1")
                            ' Used when only NILettP1 is set: P1 goes in slot 0 and the current
                            ' NILett in slot 1, so at most two rows are produced.
                            dEmployeeNIAmounts(0) = CType(de.Value, DataRow)("NIEETDP1")
                            dEmployerNIAmounts(0) = CType(de.Value, DataRow)("NIERTDP1")
                            dNI1A(0) = CType(de.Value, DataRow)("NI1ATDP1")
                            dNI1B(0) = CType(de.Value, DataRow)("NI1BTDP1")
                            dNI1C(0) = CType(de.Value, DataRow)("NI1CTDP1")
                            If NIEarningsTable.ContainsKey(sPayrollNo.Trim) = True Then
                                dNI1D(0) = DirectCast(NIEarningsTableRow(sPayrollNo.Trim)("P1Earnings1DTD"), Decimal)
                            Else
                                dNI1D(0) = 0
                            End If

                            dNI1F(0) = CType(de.Value, DataRow)("NI1FTDP1")
                            dNI1G(0) = CType(de.Value, DataRow)("NI1GTDP1")
                            dValueForPeriod(0) = CType(de.Value, DataRow)("NIPayTDP1")

                            ' For the current NI letter
                            dNILettersThisRecord(1) = CType(de.Value, DataRow)("NILett")
                            dEmployeeNIAmounts(1) = CType(de.Value, DataRow)("NIEETD")
                            dEmployerNIAmounts(1) = CType(de.Value, DataRow)("NIERTD")
                            dNI1A(1) = CType(de.Value, DataRow)("NI1ATD")
                            dNI1B(1) = CType(de.Value, DataRow)("NI1BTD")
                            dNI1C(1) = CType(de.Value, DataRow)("NI1CTD")
                            If NIEarningsTable.ContainsKey(sPayrollNo.Trim) = True Then
                                dNI1D(1) = DirectCast(NIEarningsTableRow(sPayrollNo.Trim)("Earnings1DTD"), Decimal)
                            Else
                                dNI1D(1) = 0
                            End If

                            dNI1F(1) = CType(de.Value, DataRow)("NI1FTD")
                            dNI1G(1) = CType(de.Value, DataRow)("NI1GTD")
                            dValueForPeriod(1) = CType(de.Value, DataRow)("NIPayTD")

                            ' Now we have to Calculate the accruals for each of the periods
                            ' we are the first NILETT in this

                            For iNILettCounter As Integer = 0 To 1

                                dNIablePayThisPeriod = 0.0 ' Initialize the Period 
                                dPeriodNo = 0

                                ' Get the individual DataRows in the NIGrossTable for the EmpID and the correct NILett
                                drNIDataRow = m_NIGrossTable.Select("EmpID = " & sPayrollNo.Trim & " AND NILett = '" & dNILettersThisRecord(iNILettCounter).ToString & "'")

                                ' Same period summing, over slots 0 and 1.
                                For iRowNo As Integer = 0 To drNIDataRow.Length - 1
                                    ' Get value for period and put in indexed array
                                    dPeriodNo = Val(drNIDataRow(iRowNo)("Prd").ToString)
                                    If DirectCast(CType(de.Value, DataRow)("Director"), Boolean) = True Then
                                        ' Compute the number of periods elapsed since the last Gross NIABLE YTD
                                        ' Then extrapolate for this elapsed time
                                        dNIablePayThisPeriod = Val(drNIDataRow(iRowNo)("NIPayTP").ToString) * (dPeriodNo - dPreviousPeriodNo)
                                    Else
                                        dNIablePayThisPeriod = Val(drNIDataRow(iRowNo)("NIPayTP").ToString)
                                    End If

                                    dGrossNIableTP(iNILettCounter) = Val(dGrossNIableTP(iNILettCounter)) + dNIablePayThisPeriod
                                    dPreviousPeriodNo = Val(drNIDataRow(iRowNo)("Prd").ToString)
                                Next
                            Next

                        Else    ' Only the current NI letter is in use
                            ' No earlier letter is set, so the current letter and its to-date
                            ' figures fill slot 0 and exactly one row is produced. Row one is not
                            ' conditional, so it is loaded even when NILett itself is blank.
                            dNILettersThisRecord(0) = CType(de.Value, DataRow)("NILett")
                            dEmployeeNIAmounts(0) = CType(de.Value, DataRow)("NIEETD")
                            dEmployerNIAmounts(0) = CType(de.Value, DataRow)("NIERTD")
                            dNI1A(0) = CType(de.Value, DataRow)("NI1ATD")
                            dNI1B(0) = CType(de.Value, DataRow)("NI1BTD")
                            dNI1C(0) = CType(de.Value, DataRow)("NI1CTD")
                            If NIEarningsTable.ContainsKey(sPayrollNo.Trim) = True Then
                                dNI1D(0) = DirectCast(NIEarningsTableRow(sPayrollNo.Trim)("Earnings1DTD"), Decimal)
                            Else
                                dNI1D(0) = 0
                            End If

                            dNI1F(0) = CType(de.Value, DataRow)("NI1FTD")
                            dNI1G(0) = CType(de.Value, DataRow)("NI1GTD")
                            dValueForPeriod(0) = CType(de.Value, DataRow)("NIPayTD")

                            ' Now we have to Calculate the accruals for the period

                            ' Get the individual DataRows in the NIGrossTable for the EmpID and the correct NILett
                            drNIDataRow = m_NIGrossTable.Select("EmpID = " & sPayrollNo.Trim & " AND NILett = '" & dNILettersThisRecord(0).ToString & "'")

                            ' Period summing for slot 0 only, with the same director rule.
                            For iRowNo As Integer = 0 To drNIDataRow.Length - 1
                                ' Get value for period and put in indexed array
                                dPeriodNo = Val(drNIDataRow(iRowNo)("Prd").ToString)
                                If DirectCast(CType(de.Value, DataRow)("Director"), Boolean) = True Then
                                    ' Compute the number of periods elapsed since the last Gross NIABLE YTD
                                    ' Then extrapolate for this elapsed time
                                    dNIablePayThisPeriod = Val(drNIDataRow(iRowNo)("NIPayTP").ToString) * (dPeriodNo - dPreviousPeriodNo)
                                Else
                                    dNIablePayThisPeriod = Val(drNIDataRow(iRowNo)("NIPayTP").ToString)
                                End If

                                dGrossNIableTP(0) = Val(dGrossNIableTP(0)) + dNIablePayThisPeriod
                                dPreviousPeriodNo = Val(drNIDataRow(iRowNo)("Prd").ToString)
                            Next
                        End If

                        ' Process the Record at [0]
                        ' The values are in the column order of the IPP Data Table
                        oPeriod1Row = New Object() {CInt(sPeriodDate & "01"), lngEmployeeNo, bWeeklyPay, sTaxPeriodStartDate,
                            CInt(sPeriodDate & "01"), CInt(sPeriodDate & "00"),
                            CType(de.Value, DataRow)("HolPayTD"),
                            dNILettersThisRecord(0),
                            Val(dEmployeeNIAmounts(0).ToString) - Val(dNI1F(0).ToString),
                            Val(dEmployerNIAmounts(0).ToString) - Val(dNI1G(0).ToString),
                            dNI1A(0), dNI1B(0), dNI1C(0), dNI1D(0),
                            1, 1,
                            DirectCast(CType(de.Value, DataRow)("Director"), Boolean),
                            sTaxCode, DateTime.Now, 1, m_SCONCOMP,
                            dGrossTaxableYTD,
                            Val(dValueForPeriod(0).ToString) + DirectCast(CType(de.Value, DataRow)("TaxPayP45"), Decimal),
                            dTaxPaidYTD,
                            DirectCast(CType(de.Value, DataRow)("SSPTD"), Decimal),
                            DirectCast(CType(de.Value, DataRow)("SMPTD"), Decimal),
                            0, 0, 0,
                            DirectCast(CType(de.Value, DataRow)("NetPayTP"), Decimal),
                            DirectCast(CType(de.Value, DataRow)("NetPayTP"), Decimal),
                            CType(de.Value, DataRow)("Week1Basis"),
                            1, sEmploymentStatus, "D",
                            dNI1A(0), dNI1B(0), dNI1C(0), dNI1D(0),
                            Val(dEmployeeNIAmounts(0).ToString) - Val(dNI1F(0).ToString),
                            Val(dEmployerNIAmounts(0).ToString) - Val(dNI1G(0).ToString),
                            dGrossNIableTP(0),
                            DirectCast(CType(de.Value, DataRow)("TaxPayP45"), Decimal),
                            DirectCast(CType(de.Value, DataRow)("TaxP45"), Decimal),
                            iDepartmentNo, dTaxPaidTP, dGrossTaxableTP,
                            dSWFCFHC, dSWFCAPP, dSWFCSMP,
                            dSL1 + dSL12, dSL1, dSL12}

                        ' Feed the row to the IPP Data Table
                        .LoadDataRow(oPeriod1Row, True)

                        ' Process the Record at [1]
                        If dNILettersThisRecord(1).ToString <> "" Then     '  Ignore if it is the first period
                            ' Row for slot 1, built only when its letter is non-empty, with period
                            ' suffixes 02 and 01. YTD columns add slots 0 and 1; this-period
                            ' columns take slot 1 alone. Example: employee NI 100 less NI1F 10 in
                            ' slot 0 and 50 less 5 in slot 1 give EmployeeNIYTD 135 and
                            ' EmployeeNITP 45. The first row, loaded just above, uses slot 0
                            ' alone.
                            oPeriod2Row = New Object() {CInt(sPeriodDate & "02"), lngEmployeeNo, bWeeklyPay, sTaxPeriodStartDate,
                                CInt(sPeriodDate & "02"), CInt(sPeriodDate & "01"),
                                CType(de.Value, DataRow)("HolPayTD"),
                                dNILettersThisRecord(1).ToString,
                                Val(dEmployeeNIAmounts(1).ToString) - Val(dNI1F(1).ToString) + (Val(dEmployeeNIAmounts(0).ToString) - Val(dNI1F(0).ToString)),
                                Val(dEmployerNIAmounts(1).ToString) - Val(dNI1G(1).ToString) + (Val(dEmployerNIAmounts(0).ToString) - Val(dNI1G(0).ToString)),
                                Val(dNI1A(1).ToString) + Val(dNI1A(0).ToString),
                                Val(dNI1B(1).ToString) + Val(dNI1B(0).ToString),
                                Val(dNI1C(1).ToString) + Val(dNI1C(0).ToString),
                                Val(dNI1D(1).ToString) + Val(dNI1D(0).ToString),
                                1, 1,
                                DirectCast(CType(de.Value, DataRow)("Director"), Boolean),
                                sTaxCode, DateTime.Now, 1, m_SCONCOMP,
                                dGrossTaxableYTD,
                                Val(dValueForPeriod(0).ToString) + Val(dValueForPeriod(1).ToString) + DirectCast(CType(de.Value, DataRow)("TaxPayP45"), Decimal),
                                dTaxPaidYTD,
                                DirectCast(CType(de.Value, DataRow)("SSPTD"), Decimal),
                                DirectCast(CType(de.Value, DataRow)("SMPTD"), Decimal),
                                0, 0, 0,
                                DirectCast(CType(de.Value, DataRow)("NetPayTP"), Decimal),
                                DirectCast(CType(de.Value, DataRow)("NetPayTP"), Decimal),
                                CType(de.Value, DataRow)("Week1Basis"),
                                1, sEmploymentStatus, "D",
                                dNI1A(1), dNI1B(1), dNI1C(1), dNI1D(1),
                                Val(dEmployeeNIAmounts(1).ToString) - Val(dNI1F(1).ToString),
                                Val(dEmployerNIAmounts(1).ToString) - Val(dNI1G(1).ToString),
                                dGrossNIableTP(1),
                                DirectCast(CType(de.Value, DataRow)("TaxPayP45"), Decimal),
                                DirectCast(CType(de.Value, DataRow)("TaxP45"), Decimal),
                                iDepartmentNo, 0, 0,
                                dSWFCFHC, dSWFCAPP, dSWFCSMP,
                                dSL1 + dSL12, dSL1, dSL12}

                            ' Feed the row to the IPP Data Table
                            .LoadDataRow(oPeriod2Row, True)
                        End If

                        ' Process the Record at [2]
                        If dNILettersThisRecord(2).ToString <> "" Then
                            ' Row for slot 2, with suffixes 03 and 02. YTD columns and
                            ' GrossNIABLEYTD add slots 0 to 2 whether or not slot 1 produced a
                            ' row, and TaxPayP45 is added once.
                            oPeriod3Row = New Object() {CInt(sPeriodDate & "03"), lngEmployeeNo, bWeeklyPay, sTaxPeriodStartDate,
                                CInt(sPeriodDate & "03"), CInt(sPeriodDate & "02"),
                                CType(de.Value, DataRow)("HolPayTD"),
                                dNILettersThisRecord(2).ToString,
                                Val(dEmployeeNIAmounts(2).ToString) - Val(dNI1F(2).ToString) + (Val(dEmployeeNIAmounts(1).ToString) - Val(dNI1F(1).ToString)) + (Val(dEmployeeNIAmounts(0).ToString) - Val(dNI1F(0).ToString)),
                                Val(dEmployerNIAmounts(2).ToString) - Val(dNI1G(2).ToString) + (Val(dEmployerNIAmounts(1).ToString) - Val(dNI1G(1).ToString)) + (Val(dEmployerNIAmounts(0).ToString) - Val(dNI1G(0).ToString)),
                                Val(dNI1A(2).ToString) + Val(dNI1A(1).ToString) + Val(dNI1A(0).ToString),
                                Val(dNI1B(2).ToString) + Val(dNI1B(1).ToString) + Val(dNI1B(0).ToString),
                                Val(dNI1C(2).ToString) + Val(dNI1C(1).ToString) + Val(dNI1C(0).ToString),
                                Val(dNI1D(2).ToString) + Val(dNI1D(1).ToString) + Val(dNI1D(0).ToString),
                                1, 1,
                                DirectCast(CType(de.Value, DataRow)("Director"), Boolean),
                                sTaxCode, DateTime.Now, 1, m_SCONCOMP,
                                dGrossTaxableYTD,
                                Val(dValueForPeriod(0).ToString) + Val(dValueForPeriod(1).ToString) + Val(dValueForPeriod(2).ToString) + DirectCast(CType(de.Value, DataRow)("TaxPayP45"), Decimal),
                                dTaxPaidYTD,
                                DirectCast(CType(de.Value, DataRow)("SSPTD"), Decimal),
                                DirectCast(CType(de.Value, DataRow)("SMPTD"), Decimal),
                                0, 0, 0,
                                DirectCast(CType(de.Value, DataRow)("NetPayTP"), Decimal),
                                DirectCast(CType(de.Value, DataRow)("NetPayTP"), Decimal),
                                CType(de.Value, DataRow)("Week1Basis"),
                                1, sEmploymentStatus, "D",
                                dNI1A(2), dNI1B(2), dNI1C(2), dNI1D(2),
                                Val(dEmployeeNIAmounts(2).ToString) - Val(dNI1F(2).ToString),
                                Val(dEmployerNIAmounts(2).ToString) - Val(dNI1G(2).ToString),
                                dGrossNIableTP(2),
                                DirectCast(CType(de.Value, DataRow)("TaxPayP45"), Decimal),
                                DirectCast(CType(de.Value, DataRow)("TaxP45"), Decimal),
                                iDepartmentNo, 0, 0,
                                dSWFCFHC, dSWFCAPP, dSWFCSMP,
                                dSL1 + dSL12, dSL1, dSL12}

                            ' Feed the row to the IPP Data Table
                            .LoadDataRow(oPeriod3Row, True)
                        End If

                        ' Process the Record at [3]
                        If dNILettersThisRecord(3).ToString <> "" Then
                            ' Row for slot 3, filled only in the four-letter branch, with suffixes
                            ' 04 and 03. Example: NI1A of 1000, 800, 600 and 400 in slots 0 to 3
                            ' gives NIEarnings1AYTD 2800 and NIEarnings1ATP 400.
                            oPeriod4Row = New Object() {CInt(sPeriodDate & "04"), lngEmployeeNo, bWeeklyPay, sTaxPeriodStartDate,
                                CInt(sPeriodDate & "04"), CInt(sPeriodDate & "03"),
                                CType(de.Value, DataRow)("HolPayTD"),
                                dNILettersThisRecord(3).ToString,
                                Val(dEmployeeNIAmounts(3).ToString) - Val(dNI1F(3).ToString) + (Val(dEmployeeNIAmounts(2).ToString) - Val(dNI1F(2).ToString)) + (Val(dEmployeeNIAmounts(1).ToString) - Val(dNI1F(1).ToString)) + (Val(dEmployeeNIAmounts(0).ToString) - Val(dNI1F(0).ToString)),
                                Val(dEmployerNIAmounts(3).ToString) - Val(dNI1G(3).ToString) + (Val(dEmployerNIAmounts(2).ToString) - Val(dNI1G(2).ToString)) + (Val(dEmployerNIAmounts(1).ToString) - Val(dNI1G(1).ToString)) + (Val(dEmployerNIAmounts(0).ToString) - Val(dNI1G(0).ToString)),
                                Val(dNI1A(3).ToString) + Val(dNI1A(2).ToString) + Val(dNI1A(1).ToString) + Val(dNI1A(0).ToString),
                                Val(dNI1B(3).ToString) + Val(dNI1B(2).ToString) + Val(dNI1B(1).ToString) + Val(dNI1B(0).ToString),
                                Val(dNI1C(3).ToString) + Val(dNI1C(2).ToString) + Val(dNI1C(1).ToString) + Val(dNI1C(0).ToString),
                                Val(dNI1D(3).ToString) + Val(dNI1D(2).ToString) + Val(dNI1D(1).ToString) + Val(dNI1D(0).ToString),
                                1, 1,
                                DirectCast(CType(de.Value, DataRow)("Director"), Boolean),
                                sTaxCode, DateTime.Now, 1, m_SCONCOMP,
                                dGrossTaxableYTD,
                                Val(dValueForPeriod(0).ToString) + Val(dValueForPeriod(1).ToString) + Val(dValueForPeriod(2).ToString) + Val(dValueForPeriod(3).ToString) + DirectCast(CType(de.Value, DataRow)("TaxPayP45"), Decimal),
                                dTaxPaidYTD,
                                DirectCast(CType(de.Value, DataRow)("SSPTD"), Decimal),
                                DirectCast(CType(de.Value, DataRow)("SMPTD"), Decimal),
                                0, 0, 0,
                                DirectCast(CType(de.Value, DataRow)("NetPayTP"), Decimal),
                                DirectCast(CType(de.Value, DataRow)("NetPayTP"), Decimal),
                                CType(de.Value, DataRow)("Week1Basis"),
                                1, sEmploymentStatus, "D",
                                dNI1A(3), dNI1B(3), dNI1C(3), dNI1D(3),
                                Val(dEmployeeNIAmounts(3).ToString) - Val(dNI1F(3).ToString),
                                Val(dEmployerNIAmounts(3).ToString) - Val(dNI1G(3).ToString),
                                dGrossNIableTP(3),
                                DirectCast(CType(de.Value, DataRow)("TaxPayP45"), Decimal),
                                DirectCast(CType(de.Value, DataRow)("TaxP45"), Decimal),
                                iDepartmentNo, 0, 0,
                                dSWFCFHC, dSWFCAPP, dSWFCSMP,
                                dSL1 + dSL12, dSL1, dSL12}

                            ' Feed the row to the IPP Data Table
                            .LoadDataRow(oPeriod4Row, True)
                        End If

                        ' Keep the running total of Employer NI
                        For iCounterB = 0 To 3
                            ' Adds the employer NI of all four slots as read, without subtracting
                            ' NI1G; slots the branch left unset are 0 from the reset. This runs
                            ' only when the employee got through every step above.
                            m_EmployersNIRunningTotal = m_EmployersNIRunningTotal + Convert.ToDecimal(dEmployerNIAmounts(iCounterB))
                        Next

                    Catch ex As Exception
                        ' Logs the exception, marks the run as failed and moves on to the next
                        ' employee.
                        ExceptionLogger.LogException(ex)
                        bCleanExit = False
                    End Try
                Next
            End With

            ' Write the Data
            With m_DALService.InputData
                ' The write stage runs after every employee has been tried, including when some
                ' failed.
                Try
                    .DataTable = New DataTable
                    ' The service receives a copy, so MyIPPDT is not changed by whatever
                    ' ProcessData does with its rows.
                    .DataTable = MyIPPDT.Copy

                    ' Set the data load requirement
                    .DataRequirement = "WRITEEMPLOYEEPAYMENTS"

                    ' Set the Company
                    .Company = m_Company

                    ' For each data row just call DALService to write to temp table
                    For Each dr As DataRow In .DataTable.Rows
                        ' Rows go out in the order they were loaded: employee by employee, slot 0
                        ' upward. CurrentRow is set before each ProcessData call, which handles
                        ' one row per call.
                        m_DALService.CurrentRow = dr

                        ' Process the data
                        m_DALService.ProcessData()

                    Next
                Catch ex As Exception
                    ' One exception ends the write loop, so the rows after the failing one are not
                    ' passed on. It is logged and the result becomes False.
                    ExceptionLogger.LogException(ex)
                    bCleanExit = False
                End Try

            End With
        Catch ex As Exception
            ' Covers building the columns and the setup loop. An exception there skips the
            ' employee loop and the write stage entirely.
            ExceptionLogger.LogException(ex)
            bCleanExit = False
        End Try


        ' True only when none of the three Catch blocks ran.
        Return bCleanExit
    End Function

#End Region

End Class
