Imports Brarozo.App.Conversion.Common
Imports Brarozo.App.Conversion.Common.DataUtilities
Imports Brarozo.App.Conversion.DAL
Imports Brarozo.App.Conversion.ExceptionHandler

Partial Public Class ComplexTypes
  Implements IFlow

  ''' <summary>
  ''' Builds every company pay and deduction code, rate, factor and narrative, plus each
  ''' employee's standard deductions and hours rates, in local DataTables, then sends them row by
  ''' row through m_DALService. The sections run in a fixed order: legacy pay codes, validated
  ''' company adjustments, employee variable pay, attachments, pensions, factor padding, and then
  ''' six write passes. The result is False when a read fails or when a row or section throws.
  ''' Every exception is logged, and a failed write row does not stop the rows after it.
  ''' </summary>
  Private Function WritePayDedsTables() As Boolean

    Dim blnReturnStatus As Boolean = True
    ' Keeps a section's failure that the next read's result would otherwise replace.
    Dim blnEarlierStatus As Boolean = True

    Dim strDescription As String

    ' Running AdjustmentNo counter shared by every section that adds company codes. Each new
    ' code takes the next value, so numbers stay unique and in creation order across pay codes,
    ' company adjustments, attachments and pensions.
    Dim intCount As Integer
    Dim intAdjustmentAddedCount As Integer
    ' decCodeRates and booValue are indexed directly by the legacy pay code number. They hold
    ' that code's default premium and whether it is an addition.
    Dim decCodeRates() As Decimal

    Dim strPayCodes As String
    Dim strAdjustmentKeyList As String
    Dim strAdjustmentKey As String
    Dim intPayType As Integer
    Dim intAdjNoOffset As Integer
    Dim intRateNo As Integer
    Dim intEmployeeNo As Integer
    Dim booValue() As Boolean
    Dim drowEmployee As DataRow
    Dim strEmpID As String
    Dim strRatePayCodes As String
    Dim strFactorValues As String
    Dim intPayCodeRateNo As Integer
    Dim tmpEmployeeRates As DataTable
    Dim tmpAuthorities As DataTable
    Dim tmpEmpRates As DataTable
    Dim tmpComPayDeds As DataTable
    Dim tmpCompRates As DataTable
    Dim tmpCompFactors As DataTable
    Dim tmpEmpPayDeds As DataTable
    Dim tmpCompRateFacNarrs As DataTable
    Dim intFactorNo As Integer
    Dim decEmployeeRate As Decimal ' This is for the employee's basic rate.
    Dim tmpAttachments As DataTable
    Dim tmpPENs As DataTable
    Dim tmpFunds As DataTable
    Dim intRateRange As Integer
    Dim intNarrVal As Integer
    Dim blnPercentOfBasicHours As Boolean
    Dim blnPercentOfOTHours As Boolean
    Dim blnValue As Boolean
    Dim strCodeType As String
    Dim intFundNo As Integer
    Dim intAdjNo As Integer
    Dim strClearDown As String
    Dim blnPercentOfSalary As Boolean
    Dim strPeriods As String
    Dim strCalcBasis As String
    Dim strSubtractTax As String
    Dim intRelation As Integer
    Dim strType As String
    Dim strPriority As String
    Dim decAmtToDeduct As Decimal
    Dim decAmtRemaining As Decimal
    Dim strCSARef As String
    Dim strIsDEO As String
    Dim datIssueDate As Date
    Dim decAmtOriginal As Decimal
    Dim decValue As Decimal
    Dim strAttachType As String
    Dim strStartDate As String
    Dim blnCSA As Boolean
    Dim blnCSA60PEP As Boolean
    Dim arrPayDeds As Brarozo.App.Conversion.DAL.InputData
    Dim arrCompPayAdjustments As Brarozo.App.Conversion.DAL.InputData
    Dim arrCompRates As Brarozo.App.Conversion.DAL.InputData
    Dim arrCompFactors As Brarozo.App.Conversion.DAL.InputData
    Dim arrCompRateFacNarrs As Brarozo.App.Conversion.DAL.InputData
    Dim arrEmployeeAdjustments As Brarozo.App.Conversion.DAL.InputData

    ' strPayCodes gets one five-character slot per legacy pay code row, "NNNN#", where NNNN is
    ' the new AdjustmentNo, or 0000 when no code was created for that row.
    strPayCodes = ""
    intAdjustmentAddedCount = 0
    intCount = 0
    intRelation = 0
    intPayType = 0
    intEmployeeNo = 0
    strEmpID = ""
    intRateNo = 0
    ' strFactorValues and strRatePayCodes are lookup lists scanned with InStr. strFactorValues holds 7-character
    ' slots of a multiplier times 10000 in six digits, so the seed "010000#" is multiplier 1 as
    ' factor slot 1. strRatePayCodes holds 4-character slots of three-digit pay codes, and its seed
    ' takes rate slot 1.
    strFactorValues = "010000#"
    strRatePayCodes = "001#"
    strCSARef = ""
    tmpComPayDeds = New DataTable()
    tmpEmpPayDeds = New DataTable()
    tmpCompRates = New DataTable()
    tmpCompFactors = New DataTable()
    tmpCompRateFacNarrs = New DataTable()
    tmpEmpRates = New DataTable()
    tmpEmployeeRates = New DataTable()
    tmpAuthorities = New DataTable()
    tmpFunds = New DataTable()
    tmpAttachments = New DataTable()
    tmpPENs = New DataTable()

    ' Both arrays get indexes 0 to 999, one for each pay code number.
    ReDim decCodeRates(999)
    ReDim booValue(999)

    Try
      ' Every LoadDataRow call below fills these columns by position, so this order fixes which
      ' array element lands in which column. Adding or moving a column shifts every later value
      ' in every row array.
      With tmpComPayDeds
        .Columns.Add("AdjustmentNo", GetType(System.Int32))   ' To cope with company adjustment number.
        .Columns.Add("Description", GetType(System.String))   ' To hold pay & deduction descriptions.
        .Columns.Add("Category", GetType(System.Int32))       ' To store category for adjustments.
        .Columns.Add("Type", GetType(System.Int32))           ' For type of adjustment 0 Numeric, 1 Days, etc as at imp-comadj.H
        .Columns.Add("DisplayOrder", GetType(System.Int32))   ' Needed for a default value
        .Columns.Add("RangeSetting", GetType(System.Int32))   ' Need for adjustments 
        .Columns.Add("ClearDown", GetType(System.Int32))
        .Columns.Add("LoLimit", GetType(System.String))
        .Columns.Add("HiLimit", GetType(System.String))
        .Columns.Add("CalculationBasis", GetType(System.Int16)) 'Holds the basis that the rate is calculated by 
        .Columns.Add("PercentOfBasicHours", GetType(System.Boolean)) 'True or false if percentage of basic hours
        .Columns.Add("PercentOfOTHours", GetType(System.Boolean)) 'True or false if percentage of OT hours
        .Columns.Add("PercentOfSalary", GetType(System.Boolean)) ' True or false if percentage of basic salary
        .Columns.Add("PercentOfSMP", GetType(System.Boolean)) ' True or false if percentage of Statutory Maternity Pay
        .Columns.Add("PercentOfSSP", GetType(System.Boolean)) ' True or false if percentage of Statutory Sick Pay
        .Columns.Add("PercentOfHoliday", GetType(System.Boolean)) ' True or false if percentage of Holiday
        .Columns.Add("ReportGroup", GetType(System.Int16)) 'To handle report category for Adjustments
        .Columns.Add("SubtractBasicRateTax", GetType(System.Boolean)) 'True or false to indicate Subtract Basic Rate Tax 
        .Columns.Add("Pension", GetType(System.Boolean)) ' For transferring pension settings v2.2 will be needed.
        .Columns.Add("FundNo", GetType(System.Int32))
        .Columns.Add("DefaultValue", GetType(System.Decimal))
        .Columns.Add("QualifyingEarnings", GetType(System.Boolean))
        .Columns.Add("PensionableEarnings", GetType(System.Boolean))
        .Columns.Add("CSA", GetType(System.Boolean))
        .Columns.Add("CSA60PEP", GetType(System.Boolean))
        .Columns.Add("ErsNISaving", GetType(System.Boolean))
        .Rows.Clear()

      End With

      ' GetPMEntities reports whether the read worked; on True the rows are in
      ' m_DALService.OutputData.DataTable.
      blnReturnStatus = GetPMEntities("GetPayDeds", Nothing)
      If blnReturnStatus = True Then
        ' Copy takes a snapshot separate from OutputData. m_CompPayDeds is a class field, so it
        ' is still filled when FindDescription and FindEarningsFlag read it in the employee pay
        ' loop, and it stays filled after this method returns.
        m_CompPayDeds = m_DALService.OutputData.DataTable.Copy

        For Each drowTemp As DataRow In m_CompPayDeds.Rows
          ' Pay numbers 1, 2, 3, 4, 6, 7 and 8 each pass their raw PayQE and PayPF values to
          ' WritePensionSettings under a fixed setting; every other number gets no pension
          ' setting here.
          Select Case CInt(drowTemp("PayNo"))
            Case 1 ' Basic Hours RN1
              WritePensionSettings(eDSPensionSetting.BHRN1, drowTemp("PayQE"), drowTemp("PayPF"))
            Case 3 ' O/T Hours R001
              WritePensionSettings(eDSPensionSetting.OTR001, drowTemp("PayQE"), drowTemp("PayPF"))
            Case 7 ' Normal SMP
              WritePensionSettings(eDSPensionSetting.NormSMP, drowTemp("PayQE"), drowTemp("PayPF"))
            Case 6 ' Saving SMP
              WritePensionSettings(eDSPensionSetting.SavingSMP, drowTemp("PayQE"), drowTemp("PayPF"))
            Case 8 ' SSP
              WritePensionSettings(eDSPensionSetting.SSP, drowTemp("PayQE"), drowTemp("PayPF"))
            Case 2 ' Salary
              WritePensionSettings(eDSPensionSetting.Salary, drowTemp("PayQE"), drowTemp("PayPF"))
            Case 4 ' Bonus Pay
              WritePensionSettings(eDSPensionSetting.BonusPay, drowTemp("PayQE"), drowTemp("PayPF"))
          End Select

          ' Only codes above 10 whose description is not "UNUSED", in any letter case, become
          ' company codes. Both conditions are always evaluated because And does not
          ' short-circuit.
          If CInt(drowTemp("PayNo")) > 10 And drowTemp("PayDesc").ToString.ToUpper <> "UNUSED" Then
            ' Category is built as flags: +2 when the code is not taxed and +1 when it carries
            ' no NI. Example: PayTax False with PayNI True gives 2, both False gives 3, and both
            ' True gives 0.
            intRelation = 0
            If CBool(drowTemp("PayTax")) = False Then
              intRelation = intRelation + 2
            End If
            If CBool(drowTemp("PayNI")) = False Then
              intRelation = intRelation + 1
            End If

            ' PayType "A" gives Type 0 and marks the code as an addition in booValue. Any other
            ' letter gives Type 1, a deduction, and that later makes hours entered against the
            ' code negative.
            If drowTemp("PayType").ToString = "A" Then
              intPayType = 0
              booValue(drowTemp("PayNo")) = True
            Else
              intPayType = 1
              booValue(drowTemp("PayNo")) = False
            End If

            ' The code's PayPrm is kept as the fallback premium for employees whose own premium
            ' is zero.
            decCodeRates(drowTemp("PayNo")) = drowTemp("PayPrm")

            intCount = intCount + 1
            strDescription = SafeSQL(drowTemp("PayDesc").ToString)

            ' The flags read PayPF and PayQE despite their names. By position they fill the
            ' PensionableEarnings and QualifyingEarnings columns at the end of the row, not the
            ' percentage columns.
            blnPercentOfBasicHours = GetSafeBoolean(drowTemp("PayPF"))
            blnPercentOfSalary = GetSafeBoolean(drowTemp("PayQE"))

            ' AdjustmentNo and DisplayOrder both take the running count and ClearDown is 6.
            ' CalculationBasis, ReportGroup, FundNo and DefaultValue stay zero, and every
            ' percentage flag stays False.
            tmpComPayDeds.LoadDataRow(New Object() {intCount, strDescription, intRelation, intPayType _
                     , intCount, 0, 6, "", "", 0, False, False, False, False, False, False, 0, False, False _
                     , 0, 0, blnPercentOfSalary, blnPercentOfBasicHours}, True)
            ' Example: when only rows 11 and 12 produce codes, numbered 1 and 2, strPayCodes
            ' reads "0000#" ten times followed by "0001#0002#".
            strPayCodes = strPayCodes & Format(intCount, "0000") & "#"
          Else
            ' Skipped codes still take a slot, so slot k always belongs to the k-th row read.
            strPayCodes = strPayCodes & "0000#"
          End If
        Next
      End If

    Catch ex As Exception
      ' A failure anywhere in this block is logged and sets the result to False, leaving
      ' tmpComPayDeds with only the rows added so far.
      ExceptionLogger.LogException(ex)
      blnReturnStatus = False
    End Try

    ' Load Company adjustments that were calculated during the validation process, so that come first.
    For Each cadj As CompanyAdjustment In IPPAdjustments.CompanyAdjustments
      ' Adjustments found during validation are numbered straight after the legacy pay codes.
      ' Each number is written back onto its CompanyAdjustment object, so anything holding that
      ' object sees the same AdjustmentNo. This loop runs even when the pay code read failed.
      intCount = intCount + 1
      cadj.AdjustmentNo = intCount
      tmpComPayDeds.LoadDataRow(New Object() {intCount, cadj.Description, cadj.Category, cadj.Type, intCount, 0, 6, "", "", 0 _
                                   , False, False, False, False, False, False, False, False, 0, False, 0 _
                                   , cadj.SubClassification, intAdjustmentAddedCount, False, False, 0.0}, True)
    Next
    blnEarlierStatus = blnReturnStatus
    ' The three reads are chained: each runs only when the one before it succeeded, and the
    ' block below checks the result of the last one attempted.
    blnReturnStatus = GetPMEntities("GetEmployeeRates", Nothing)
    If blnReturnStatus = True Then
      ' tmpEmployeeRates feeds FindEmployeeRate, tmpAuthorities supplies attachment names and
      ' tmpFunds supplies pension fund names.
      tmpEmployeeRates = m_DALService.OutputData.DataTable.Copy

      blnReturnStatus = GetPMEntities("GetCompanyAUTH", Nothing)
      If blnReturnStatus = True Then
        tmpAuthorities = m_DALService.OutputData.DataTable.Copy

        blnReturnStatus = GetPMEntities("GetCompanyPFCO", Nothing)
        If blnReturnStatus = True Then
          tmpFunds = m_DALService.OutputData.DataTable.Copy
        End If
      End If
    End If

    ' Everything from here to the write passes shares this Try. An exception not caught by an
    ' inner block, such as one in the employee pay loop, skips every later section and all
    ' writes.
    If blnReturnStatus = True Then
      Try
        With tmpEmpPayDeds
          ' Several rows below are loaded with fewer values than this table has columns.
          ' LoadDataRow leaves the columns past the end of the array at their defaults.
          .Columns.Add("EmployeeNo", GetType(System.Int32)) ' Needed to hold employee primary key.
          .Columns.Add("AdjustmentNo", GetType(System.Int16)) ' Needed to hold adjustment number
          .Columns.Add("Standard", GetType(System.Decimal)) ' Needed for factor standard value
          .Columns.Add("ValueTodate", GetType(System.Decimal)) ' Needed for factor valueTodate figure
          .Columns.Add("CarryOverValue", GetType(System.Decimal)) 'Needed to hold carryover value
          .Columns.Add("LoLimit", GetType(System.String))
          .Columns.Add("HiLimit", GetType(System.String))
          .Columns.Add("CSARef", GetType(System.String)) ' String for the CSA Reference
          .Columns.Add("AEOIssueDate", GetType(System.String)) ' String for the Issue Date.
          .Columns.Add("AEOOriginalValue", GetType(System.Decimal)) ' Decimal for a lump sum Original Value
          .Rows.Clear()

        End With

        ' QualifyingEarnings and PensionableEarnings are integer columns, but the rows below
        ' pass them Boolean flags, which are stored converted to integers.
        With tmpCompRates
          .Columns.Add("RateNo", GetType(System.Int16))
          .Columns.Add("NarrativeNo", GetType(System.Int32))
          .Columns.Add("QualifyingEarnings", GetType(System.Int32))
          .Columns.Add("PensionableEarnings", GetType(System.Int32))
          .Rows.Clear()
        End With

        With tmpCompFactors
          .Columns.Add("FactorNo", GetType(System.Int16))
          .Columns.Add("NarrativeNo", GetType(System.Int32))
          .Columns.Add("FactorValue", GetType(System.Decimal))
          .Rows.Clear()
        End With

        ' Narrative IDs are shared by rates and factors; both tables point at them through
        ' NarrativeNo.
        With tmpCompRateFacNarrs
          .Columns.Add("ID", GetType(System.Int32)) ' For BRAROZO Primary Key
          .Columns.Add("Narrative", GetType(System.String)) ' For the narrative.
          .Rows.Clear()
        End With

        ' Each row's RateNo receives intPayCodeRateNo, the pay code's slot in strRatePayCodes. Its
        ' FactorNo receives intFactorNo, the multiplier's slot in strFactorValues.
        With tmpEmpRates
          .Columns.Add("EmployeeNo", GetType(System.Int16))
          .Columns.Add("RateNo", GetType(System.Int16))
          .Columns.Add("Hours", GetType(System.Decimal))
          .Columns.Add("Rate", GetType(System.Decimal))
          .Columns.Add("FactorNo", GetType(System.Int16))
          .Rows.Clear()
        End With

        blnReturnStatus = GetPMEntities("GetEmployeeVAR", Nothing)
        If blnReturnStatus = True Then
          m_EmployVAR = m_DALService.OutputData.DataTable.Copy

          Dim decVarValue As Decimal
          Dim decCalValue As Decimal
          Dim intPayCodePos As Integer
          decVarValue = 0
          decCalValue = 0
          intPayCodePos = 0
          intPayCodeRateNo = 0
          ' Narrative IDs handed out here start after 3, so the first narrative created is 4. ID
          ' 3 itself is reused as the narrative of the padding factors.
          intNarrVal = 3
          intFactorNo = 1
          strCodeType = ""
          decEmployeeRate = 0
          ' Each employee row carries up to 15 pay slots, PayCod01 to PayCod15, each with
          ' matching PayAmH, PayPrm and PayAmt columns.
          For Each dRe As DataRow In m_EmployVAR.Rows
            strEmpID = dRe("EmpID").ToString
            ' EmpID must be found in m_EmployeeIDs by its primary key. If it is missing,
            ' drowEmployee is Nothing and the exception ends the whole block before any write
            ' pass.
            drowEmployee = m_EmployeeIDs.Rows.Find(strEmpID.Trim())
            intEmployeeNo = Val(drowEmployee("EmployeeNo").ToString)
            blnValue = False
            ' Repeated codes are looked for within each employee's own slots.
            m_PayCodes = Nothing
            For i As Short = 1 To 15

              intRateNo = dRe("PayCod" & Format(i, "00"))

              ' Codes 10 and below are skipped, as are codes for which PayCodeExists returns
              ' True, those already in an earlier slot of this employee. Only the rest become
              ' hours rates or standard deductions.
              If intRateNo > 10 Then
                If Not PayCodeExists(intRateNo) Then

                  ' A True PayAmH means the amount is hours, so the code becomes an hours rate
                  ' with a multiplier. Otherwise the amount is a straight value.
                  If dRe("PayAmH" & Format(i, "00")) Then ' True = Hours
                    decVarValue = dRe("PayPrm" & Format(i, "00"))
                    decCalValue = dRe("PayAmt" & Format(i, "00"))

                    ' A zero premium falls back to the code's company default. Example: code 15
                    ' with PayPrm 0 and a company PayPrm of 1.5 uses 1.5.
                    If decVarValue = 0 Then
                      decVarValue = decCodeRates(intRateNo)
                    End If
                    ' Deduction codes store their hours negated, so 8 hours on a deduction code
                    ' becomes -8.
                    If booValue(intRateNo) = False Then
                      decCalValue = -decCalValue
                    End If

                    ' Finds or adds the pay code's slot in strRatePayCodes. A new code appends
                    ' "NNN#", and its rate number is the slot count: "001#" plus "015#" is 8
                    ' characters, and 8 / 4 = 2. New codes also get a narrative holding the
                    ' code's description and a company rate row.
                    intPayCodePos = InStr(strRatePayCodes, Format(intRateNo, "000"))
                    If intPayCodePos = 0 Then
                      strRatePayCodes = strRatePayCodes & Format(intRateNo, "000") & "#"
                      intPayCodeRateNo = strRatePayCodes.Length / 4
                      intNarrVal = intNarrVal + 1
                      strCodeType = FindDescription(m_CompPayDeds, intRateNo, "PayNo", "PayDesc")
                      ' These flags read PayQE and PayPF despite their names, and by position
                      ' they fill QualifyingEarnings and PensionableEarnings on the company rate
                      ' row.
                      blnPercentOfOTHours = FindEarningsFlag(m_CompPayDeds, intRateNo, "PayNo", "PayQE")
                      blnPercentOfBasicHours = FindEarningsFlag(m_CompPayDeds, intRateNo, "PayNo", "PayPF")
                      ' A code with no description found gets "Not Known", so the narrative text
                      ' is never blank.
                      If strCodeType = "" Then
                        strCodeType = "Not Known"
                      End If
                      strCodeType = SafeSQL(strCodeType)

                      tmpCompRateFacNarrs.LoadDataRow(New Object() {intNarrVal, strCodeType}, True)
                      tmpCompRates.LoadDataRow(New Object() {intPayCodeRateNo, intNarrVal, blnPercentOfOTHours, blnPercentOfBasicHours}, True)
                    Else
                      ' InStr returns the 1-based start of the match and each slot is four
                      ' characters, so the slot is the position divided by 4, rounded by CInt,
                      ' plus 1. Example: "015" at position 5 gives CInt(1.25) + 1 = 2, and
                      ' position 9 gives 3.
                      intPayCodeRateNo = CInt(intPayCodePos / 4) + 1
                    End If

                    ' The multiplier is found the same way, in 7-character slots of strFactorValues.
                    ' Example: 1.5 formats as "015000", and appended to the seed it makes 14
                    ' characters, so it becomes factor 14 / 7 = 2.
                    intPayCodePos = InStr(strFactorValues, Format(decVarValue * 10000, "000000"))
                    If intPayCodePos = 0 Then
                      strFactorValues = strFactorValues & Format(decVarValue * 10000, "000000") & "#"
                      intFactorNo = strFactorValues.Length / 7
                      ' Only 12 factors are kept. A 13th or later multiplier is still appended
                      ' to strFactorValues, but it gets no narrative or factor row, and the employee is
                      ' pointed at factor 12.
                      If intFactorNo > 12 Then
                        intFactorNo = 12
                      Else
                        ' A new multiplier within the limit takes the next narrative ID, with
                        ' text from FindFactorNarr, and gets a factor row holding the raw
                        ' multiplier.
                        intNarrVal = intNarrVal + 1
                        ' Need to write it here for buggy narratives but safe anyway.
                        tmpCompRateFacNarrs.LoadDataRow(New Object() {intNarrVal, FindFactorNarr(decVarValue)}, True)
                        tmpCompFactors.LoadDataRow(New Object() {intFactorNo, intNarrVal, decVarValue}, True)
                      End If
                    Else
                      ' Example: a match at position 8 gives CInt(8 / 7) + 1 = 2. Matches beyond
                      ' the 12th slot are capped to 12, as for new values.
                      intFactorNo = CInt(intPayCodePos / 7) + 1
                      If intFactorNo > 12 Then
                        intFactorNo = 12
                      End If
                    End If
                    ' Each employee hours line carries the employee's basic rate from
                    ' FindEmployeeRate, the signed hours, and both slot numbers.
                    decEmployeeRate = FindEmployeeRate(tmpEmployeeRates, intEmployeeNo)
                    tmpEmpRates.LoadDataRow(New Object() {intEmployeeNo, intPayCodeRateNo, decCalValue, decEmployeeRate, intFactorNo}, True)
                  Else ' No not hours so the calculation value is a straight value.
                    decValue = GetSafeDecimal(dRe("PayAmt" & Format(i, "00")))
                    Dim objRet() As Object
                    Dim objRetPEN() As Object
                    ' Codes 998, 997 and 996 are built by their own helpers, which return a
                    ' whole employee row or Nothing. Nothing adds no row.
                    Select Case intRateNo
                      Case 998 ' Pension Death Benefit
                        objRetPEN = AddPenDeathBenefitEmployeeAdjustment(intEmployeeNo, decValue)
                        If Not objRetPEN Is Nothing Then
                          tmpEmpPayDeds.LoadDataRow(objRetPEN, True)
                        End If
                      Case 997 ' Flex Accessing Pension
                        objRet = AddFlexAccessingPensionEmployeeAdjustment(intEmployeeNo, decValue)
                        If Not objRet Is Nothing Then
                          tmpEmpPayDeds.LoadDataRow(objRet, True)
                        End If
                      Case 996 ' Serious Ill Health Lump Sum
                        objRet = AddSeriousIllHealthLumpSumEmployeeAdjustment(intEmployeeNo, decValue)
                        If Not objRet Is Nothing Then
                          tmpEmpPayDeds.LoadDataRow(objRet, True)
                        End If
                      Case Else
                        ' Other codes are mapped to their new AdjustmentNo by reading slot
                        ' intRateNo of strPayCodes, which starts at character intRateNo * 5 - 4.
                        ' Example: code 12 reads characters 56 to 59, the 12th slot. This relies
                        ' on the legacy pay codes having been read in PayNo order from 1 with no
                        ' gaps. A slot of "0000" gives AdjustmentNo 0.
                        intRateNo = Mid(strPayCodes, intRateNo * 5 - 4, 4)
                        ' The raw PayAmt becomes the Standard value; ValueTodate and
                        ' CarryOverValue start at zero.
                        tmpEmpPayDeds.LoadDataRow(New Object() {intEmployeeNo, intRateNo, dRe("PayAmt" & Format(i, "00")), 0, 0, "", "", ""}, True)
                    End Select
                  End If
                End If
              End If
            Next
          Next

        End If

        Dim strAttachPriority As String

        ' Working values are reset before the attachments. For this section only,
        ' strAdjustmentKeyList collects "#" plus a seven-character key plus a three-digit
        ' AdjustmentNo for each attachment code created, so attachments that share a key share
        ' one company code.
        strAdjustmentKeyList = ""
        strCodeType = ""
        strStartDate = ""
        strPeriods = ""
        strCalcBasis = ""
        strClearDown = ""
        strAdjustmentKey = ""
        strAttachType = ""
        strDescription = ""
        intAdjNo = 0
        strAttachPriority = ""
        blnPercentOfBasicHours = False
        decAmtToDeduct = 0
        decAmtRemaining = 0
        strCSARef = ""
        ' Starts at the default Date value.
        datIssueDate = #12:00:00 AM#
        decAmtOriginal = 0

        'Get priority order information before pension info. so that indicator can be applied.
        blnEarlierStatus = blnEarlierStatus And blnReturnStatus
        blnReturnStatus = GetPMEntities("GetAttachments", Nothing)
        If blnReturnStatus = True Then
          Try
            tmpAttachments = m_DALService.OutputData.DataTable.Copy

            For Each drowEmp As DataRow In tmpAttachments.Rows
              ' Only rows with status A or T are converted, and Type 1 is skipped whatever its
              ' status.
              If (drowEmp("Status").ToString = "A" Or drowEmp("Status").ToString = "T") And (Not CInt(drowEmp("Type")) = 1) Then

                strEmpID = drowEmp("EmpID").ToString
                drowEmployee = m_EmployeeIDs.Rows.Find(strEmpID.Trim())
                intEmployeeNo = Val(drowEmployee("EmployeeNo").ToString)
                strAttachPriority = drowEmp("Priority").ToString

                ' Only the first character of Priority counts. A character that sorts before
                ' "1", such as "0", is raised to "1".
                strAttachPriority = Mid(strAttachPriority, 1, 1)

                If strAttachPriority < "1" Then
                  strAttachPriority = "1"
                End If

                strCSARef = drowEmp("CSAReference").ToString

                ' AmtOriginal is read for every attachment and ends up in AEOOriginalValue.
                decAmtOriginal = drowEmp("AmtOriginal")

                ' I need to get an issue date as well for Lump Sum AEOs
                If Not String.IsNullOrEmpty(drowEmp("StartDate").ToString) Then
                  ' StartDate is read as yyyyMMdd: characters 1 to 4 are the year, 5 to 6 the
                  ' month and 7 to 8 the day. A non-numeric value throws and ends this section
                  ' through its Try.
                  datIssueDate = DateSerial(Mid(drowEmp("StartDate").ToString, 1, 4), Mid(drowEmp("StartDate").ToString, 5, 2), Mid(drowEmp("StartDate").ToString, 7, 2))
                Else
                  datIssueDate = #12:00:00 AM#
                End If

                ' Both flags are reset for each row, so only types 2 and 10 set CSA or CSA60PEP.
                blnCSA = False
                blnCSA60PEP = False
                ' Each type fixes four key parts: code type, periods, calculation basis and
                ' strClearDown. They fill Category, RangeSetting, CalculationBasis and ClearDown
                ' and also build the key. Here blnPercentOfBasicHours only decides whether a
                ' zero remaining balance still gets a row.
                Select Case CInt(drowEmp("Type"))
                  Case 2 ' Fixed %
                    strCodeType = "03"  ' DSCourt Order Code (small claims)
                    strPeriods = "9"    ' DSCourt Deduction Code. 9 = Other (unspecified)
                    strCalcBasis = "06"
                    strClearDown = "0"
                    strAttachType = "DEO"
                    blnPercentOfBasicHours = False 'Clear because there will be three transactions.
                    blnCSA = True
                  Case 10
                    strCodeType = "03"
                    strPeriods = "9"
                    strCalcBasis = "06"
                    strClearDown = "0"
                    strAttachType = "DEO"
                    blnPercentOfBasicHours = False
                    blnCSA60PEP = True
                  ' Start dates are compared as text, which orders correctly because the values
                  ' are equal-length yyyyMMdd strings. A date before "19981001" ends with code
                  ' "08", a later one before "20070101" with "09", and a later date or a blank
                  ' one with "15".
                  Case 3, 4 ' Debt repayment Any ref. number length & CCCS/Debt Agency Contrib. Code
                    strStartDate = drowEmp("StartDate").ToString 'Get start date because only three options available after DataStart v3.5
                    If strStartDate < "19981001" Then
                      strCodeType = "08" '  Exclusive LGFC(Local Government Finance Charge aka Poll/Community Charge)
                    ElseIf strStartDate < "20070101" Then
                      strCodeType = "09" ' Community Charge DSCourt Order Code. council_tax applies from 1 April 1993
                    End If
                    If strStartDate > "20070100" Or strStartDate = "" Then
                      strCodeType = "15" 'New? scottish_water
                    End If
                    strPeriods = "0"  'Only one value 0 = N/A. Ref number does not need to be the same as DSCourt.
                    strCalcBasis = "01" ' Arreas deduction in full payments.
                    strClearDown = "0"
                    strAttachType = "Council Tax"
                    blnPercentOfBasicHours = True 'Set True because there will be multiple transactions.
                  Case 5 ' Earnings Arrestment  ORG 10 + Ref No of Employer's Court Order Form No
                    strCodeType = "10"
                    strPeriods = "0"
                    strCalcBasis = "00" ' Post Tax.
                    strClearDown = "0"
                    strAttachType = "Earnings Arrestment"
                    blnPercentOfBasicHours = True 'Set True because there will be multiple transactions.
                  Case 6 ' Fines
                    strCodeType = "14" ' DSCourt Order Code (Warrant & charging ord)
                    strPeriods = "0" 'Only one value 0 = N/A. Ref number does not need to be the same as DSCourt.
                    strCalcBasis = "01" ' Normal Arreas deduction in full each period
                    strClearDown = "0"
                    strAttachType = "Fines"
                    blnPercentOfBasicHours = True 'Set True because there will be multiple transactions.
                  Case 7 ' Priority Order Earnings       Fed Ref is the RefNo from the Court Order.
                    strCodeType = "03"
                    strPeriods = "9" 'DSCourt Deduction code = Other (unspecified) cos  can't see Child Suppts.
                    strCalcBasis = "00" ' Variable pct/amt  DSCourt Deduction code = 00 Post-tax Deduction
                    strClearDown = "7" 'Normal Arreas DSCourt ('DSCourt Payment to Creditor Code')
                    strAttachType = "Priority Order"
                    blnPercentOfBasicHours = True ' Set to True because multiple DataStart transactions.
                  ' Type 11 with AmtPct 0 is a fixed value, with code "19" and basis "06". A
                  ' percentage uses "26" when DEARate is 2 and "18" otherwise, with basis "01".
                  Case 11 ' DEO Direct Earnings Attachment         Fed Ref No is the BRAROZO attachment  no. uniquely identifying the record (9 chrs). Priority No of DE Att (0-9)
                    If CInt(drowEmp("AmtPct")) = 0 Then
                      strCodeType = "19" ' DEO Code Direct Earnings Attachment Value 
                      strAttachType = "Direct Earnings Attachment Value"
                      strCalcBasis = "06"
                    Else
                      If CInt(drowEmp("DEARate")) = 2 Then
                        strCodeType = "26" ' DSCourt Deduction Code High Rate DEA
                        strAttachType = "Direct Earnings Attachment High Rate"
                      Else
                        strCodeType = "18" ' DSCourt Deduction Code Normal Rate DEA
                        strAttachType = "Direct Earnings Attachment"
                      End If
                      strCalcBasis = "01"
                    End If
                    strPeriods = "0" 'Only one value 0 = N/A.
                    strClearDown = "0"
                    blnPercentOfBasicHours = True 'Set True because multiple DataStart transactions.
                  ' Any type not listed above lands here.
                  Case Else ' PEO
                    strCodeType = "03" 'DSCourt Order Code (small claims)
                    strPeriods = "8" 'DSCourt Deduction Code 8 = protected earnings
                    strCalcBasis = "06"
                    strClearDown = "6"
                    strAttachType = "Protected Earnings"
                    blnPercentOfBasicHours = True 'Set true because multiple DataStart transactions.
                End Select

                ' A row is kept only when something remains to deduct, except types 2 and 10:
                ' their flag is False, so they are kept even at zero. Example: a type 5 row with
                ' AmtRemaining 0 is dropped.
                If CDec(drowEmp("AmtRemaining")) <> 0 Or blnPercentOfBasicHours = False Then

                  ' Key layout: code type (2 characters), periods (1), calculation basis (2),
                  ' strClearDown (1) and priority (1), 7 characters in all. Example: type 2 at
                  ' priority 1 gives "0390601".
                  strAdjustmentKey = strCodeType & strPeriods & strCalcBasis & strClearDown & strAttachPriority

                  ' InStr finds the "#" that starts a matching entry; 0 means no code has this
                  ' key yet.
                  intAdjNo = InStr(strAdjustmentKeyList, "#" & strAdjustmentKey)

                  If intAdjNo = 0 Then
                    ' The description falls back from the authority name to Ref to the
                    ' attachment type label. A priority above 1 is appended, so priority 2 reads
                    ' "Name(2)".
                    strDescription = FindDescription(tmpAuthorities, CInt(drowEmp("Authority")), "AuthNo", "AuthName")
                    If strDescription = "" Then
                      strDescription = drowEmp("Ref").ToString
                    End If
                    If strDescription = "" Then
                      strDescription = strAttachType
                    End If
                    strDescription = SafeSQL(strDescription)
                    If strAttachPriority > "1" Then
                      strDescription = strDescription & "(" & strAttachPriority & ")" ' To get the priority number onto it for info.
                    End If
                    intCount = intCount + 1

                    ' The attachment code is Type 1. Category, RangeSetting, ClearDown and
                    ' CalculationBasis take the numeric key parts, and blnCSA and blnCSA60PEP
                    ' fill the CSA and CSA60PEP columns.
                    tmpComPayDeds.LoadDataRow(New Object _
                            () {intCount, strDescription, CType(strCodeType, Integer), 1, intCount, CType(strPeriods, Integer), CType(strClearDown, Integer), "", "", CType(strCalcBasis, Integer) _
                                , False, False, False, False, False, False, 0, False, False, 0, 0, 0, 0, blnCSA, blnCSA60PEP}, True)

                    ' Each entry is 11 characters. Example: key "0390601" created as
                    ' AdjustmentNo 25 appends "#0390601025".
                    strAdjustmentKeyList = strAdjustmentKeyList & "#" & strAdjustmentKey & Format(intCount, "000")
                    intAdjNo = intCount
                  Else
                    ' The AdjustmentNo starts 8 characters after the "#", just past the
                    ' 7-character key. Example: a match at 1 reads characters 9 to 11, "025",
                    ' which Val turns into 25.
                    intAdjNo = Val(Mid(strAdjustmentKeyList, intAdjNo + 8, 3))
                  End If

                  decAmtToDeduct = drowEmp("AmtToDeduct")
                  decAmtRemaining = drowEmp("AmtRemaining")
                  ' When AmtRemaining is zero, which only types 2 and 10 get past the filter
                  ' with, ValueTodate takes the year-to-date deducted amount instead.
                  If decAmtRemaining = 0 Then
                    decAmtRemaining = drowEmp("AMTDedYTD")
                  End If
                  ' A blank CSAReference falls back to Ref.
                  If strCSARef.Trim = "" Then
                    strCSARef = drowEmp("Ref").ToString ' for older BRAROZO system references.
                  End If

                  ' By position, Standard is the amount to deduct, ValueTodate the remaining
                  ' amount, CarryOverValue DEDBFwd and LoLimit PENormal. The row then carries
                  ' the CSA reference, the issue date and the original amount.
                  tmpEmpPayDeds.LoadDataRow(New Object() {intEmployeeNo, intAdjNo, decAmtToDeduct, decAmtRemaining, drowEmp("DEDBFwd").ToString, drowEmp("PENormal").ToString, "", strCSARef, datIssueDate, decAmtOriginal}, True)
                End If
              End If
            Next

          Catch ex As Exception
            ' The attachment loop stops at the failing row and the error is logged; the pension
            ' section below still runs.
            ExceptionLogger.LogException(ex)
            blnReturnStatus = False
          End Try

        End If

        ' strAdjustmentKeyList is emptied, so pension keys are matched only against pension codes.
        strAdjustmentKeyList = ""
        strAdjustmentKey = ""
        strAttachType = ""
        strDescription = ""
        strPriority = ""
        strSubtractTax = ""
        blnPercentOfBasicHours = False
        strCSARef = ""
        strIsDEO = ""
        intFundNo = 0
        ' intAdjNoOffset is the offset from the "#" of a pension entry to its AdjustmentNo: the
        ' "#" plus a 13-character key.
        intAdjNoOffset = 14

        blnEarlierStatus = blnEarlierStatus And blnReturnStatus
        blnReturnStatus = GetPMEntities("GetEmployeePEN", Nothing)
        If blnReturnStatus = True Then
          Try
            tmpPENs = m_DALService.OutputData.DataTable.Copy

            For Each drow As DataRow In tmpPENs.Rows
              strEmpID = drow("EmpID").ToString
              drowEmployee = m_EmployeeIDs.Rows.Find(strEmpID.Trim())
              intEmployeeNo = Val(drowEmployee("EmployeeNo").ToString)
              ' Priority resets to 1 for every row; only CN, CR and CA change it, to 2, 3 and 4.
              strPriority = "1" 'Only one funds allowed for UK Payroll.
              ' The main scheme is converted only for status A or T. The AVC, FSAVC, stakeholder
              ' and auto enrolment blocks below each check their own status, whatever the main
              ' status is.
              If (drow("Status").ToString = "A" Or drow("Status").ToString = "T") Then ' Reveals if pension is active & if executed.
                intFundNo = GetSafeInt(drow("FundNo"))
                strType = drow("SchemeType").ToString

                If strType = "N" Then
                  strCodeType = "01" ' Normal Pension
                  strPeriods = "0"
                  strAttachType = "Normal Pension"
                  strCSARef = ""
                  strIsDEO = ""
                ElseIf strType = "P" Then
                  strCodeType = "03" ' PPP
                  strPeriods = "0"
                  strAttachType = "PPP Pension"
                  strCSARef = ""
                  strIsDEO = ""
                ElseIf strType = "CN" Then
                  strCodeType = "01" 'Pension Contribution
                  strPeriods = "7" ' 7 to indicate that it is for COMP; rather than normal or PPP.
                  strAttachType = "COMP Pension(N)"
                  strCSARef = ""
                  strIsDEO = ""
                  strPriority = "2"
                ElseIf strType = "CR" Then
                  strCodeType = "01"
                  strPeriods = "7"
                  strAttachType = "COMP Pension(R)"
                  ' CR and CA put "LOWER" and "UPPER" into strCSARef and strIsDEO. By position
                  ' these fill LoLimit and HiLimit on both the company and the employee rows.
                  strCSARef = "LOWER"
                  strIsDEO = "UPPER"
                  strPriority = "3"
                ElseIf strType = "CA" Then
                  strCodeType = "01"
                  strPeriods = "7"
                  strAttachType = "COMP Pension(A)"
                  strCSARef = "LOWER"
                  strIsDEO = "UPPER"
                  strPriority = "4"
                ElseIf strType = "SS" Then
                  strCodeType = "00"
                  strPeriods = "0"
                  strAttachType = "Salary Sacrifice"
                  strCSARef = ""
                  strIsDEO = ""
                  strPriority = "1"
                End If
                ' A scheme is converted only when an employee or employer contribution or
                ' year-to-date value is non-zero.
                If CDec(drow("EEContrib")) <> 0 Or CDec(drow("EEYTD")) <> 0 Or _
                  CDec(drow("ERContrib")) <> 0 Or CDec(drow("ERYTD")) <> 0 Then
                  ' Percentage contributions use basis "02" for salary sacrifice and "01"
                  ' otherwise, and fixed amounts use "06". The flag set here fills all six
                  ' percentage columns of the Ees code.
                  If CBool(drow("EEPercent")) = True Then
                    If drow("SchemeType").ToString = "SS" Then
                      strCalcBasis = "02"
                    Else
                      strCalcBasis = "01"
                    End If
                    blnPercentOfBasicHours = True
                  Else
                    strCalcBasis = "06"
                    blnPercentOfBasicHours = False
                  End If
                  ' Main-scheme keys always carry subtract tax "0", so their
                  ' SubtractBasicRateTax is False.
                  strSubtractTax = "0"

                  ' Key layout: code type (2), priority (1), basis (2), periods (1), subtract
                  ' tax (1), "FN", a three-digit fund number and "M". Example: a normal
                  ' percentage scheme on fund 5 gives "0110100FN005M", 13 characters.
                  strAdjustmentKey = strCodeType & strPriority & strCalcBasis & strPeriods & strSubtractTax & "FN" & Format(intFundNo, "000") & "M"

                  intAdjNo = InStr(strAdjustmentKeyList, "#" & strAdjustmentKey)

                  If intAdjNo = 0 Then
                    ' The description falls back from the fund name to SchemeRef to the scheme
                    ' label. " Ees" and " Ers" are appended for the two codes.
                    strDescription = FindDescription(tmpFunds, CInt(drow("FundNo")), "FundNo", "FundName")
                    If strDescription = "" Then
                      strDescription = drow("SchemeRef").ToString 'Uses fund name field or pension type for labels. 
                    End If
                    If strDescription = "" Then
                      strDescription = strAttachType
                    End If
                    strDescription = SafeSQL(strDescription)
                    intCount = intCount + 1

                    ' The employee code is Type 1 with ReportGroup 1, Pension True and the fund
                    ' number.
                    tmpComPayDeds.LoadDataRow(New Object() {intCount, strDescription & " Ees", CType(strCodeType, Int32), 1, intCount, CType(strPeriods, Int32), 6, strCSARef, strIsDEO, CType(strCalcBasis, Int32), blnPercentOfBasicHours, blnPercentOfBasicHours, blnPercentOfBasicHours, blnPercentOfBasicHours, blnPercentOfBasicHours, blnPercentOfBasicHours, 1, strSubtractTax = "1", True, intFundNo, 0, 0, 0}, True)
                    ' Only the Ees number is stored. The Ers code is always created straight
                    ' after it, so employee rows reach it as intAdjNo + 1.
                    strAdjustmentKeyList = strAdjustmentKeyList & "#" & strAdjustmentKey & Format(intCount, "000")
                    intAdjNo = intCount
                    intCount = intCount + 1

                    ' The Ers basis depends only on ERPercent: "01" for a percentage and "06"
                    ' for a fixed amount.
                    If CBool(drow("ERPercent")) = True Then
                      strCalcBasis = "01"
                      blnPercentOfBasicHours = True
                    Else
                      strCalcBasis = "06"
                      blnPercentOfBasicHours = False
                    End If
                    ' The employer code is Category 4, Type 0 and ReportGroup 2, with
                    ' SubtractBasicRateTax False.
                    tmpComPayDeds.LoadDataRow(New Object() {intCount, strDescription & " Ers", 4, 0, intCount, CType(strPeriods, Int32), 6, strCSARef, strIsDEO, CType(strCalcBasis, Int32), blnPercentOfBasicHours, blnPercentOfBasicHours, blnPercentOfBasicHours, blnPercentOfBasicHours, blnPercentOfBasicHours, blnPercentOfBasicHours, 2, False, True, intFundNo, 0, 0, 0}, True)
                  Else
                    ' Example: for the entry "#0110100FN005M030" found at 1, characters 15 to 17
                    ' are "030", giving 30.
                    intAdjNo = Val(Mid(strAdjustmentKeyList, intAdjNo + intAdjNoOffset, 3))
                  End If
                  ' Year-to-date values are stored negated in ValueTodate. The second row goes
                  ' to intAdjNo + 1, the paired Ers code.
                  tmpEmpPayDeds.LoadDataRow(New Object() {intEmployeeNo, intAdjNo, drow("EEContrib"), -CDec(drow("EEYTD")), 0, strCSARef, strIsDEO}, True)
                  tmpEmpPayDeds.LoadDataRow(New Object() {intEmployeeNo, intAdjNo + 1, drow("ERContrib"), -CDec(drow("ERYTD")), 0, strCSARef, strIsDEO, ""}, True)
                End If
              End If
              'AVC Pension setup
              If drow("AVCStatus").ToString = "A" Or drow("AVCStatus").ToString = "T" Then
                ' The AVC code type follows the main SchemeType ("03" for P, otherwise "01").
                ' The subtract-tax part comes from AVCSubtractTax, and the key ends in "A".
                intFundNo = GetSafeInt(drow("AVCFundNo"))
                If CDec(drow("AVCEEContrib")) <> 0 Or CDec(drow("AVCEEYTD")) <> 0 Or _
                  CDec(drow("AVCERContrib")) <> 0 Or CDec(drow("AVCERYTD")) <> 0 Then
                  If drow("SchemeType").ToString = "P" Then
                    strCodeType = "03" ' PPP
                  Else
                    strCodeType = "01" ' Normal Pension
                  End If
                  strPeriods = "0"
                  strAttachType = "AVC Pension"
                  If CBool(drow("AVCEEPercent")) = True Then
                    strCalcBasis = "01"
                    blnPercentOfBasicHours = True
                  Else
                    strCalcBasis = "06"
                    blnPercentOfBasicHours = False
                  End If
                  If CBool(drow("AVCSubtractTax")) = True Then
                    strSubtractTax = "1"
                  Else
                    strSubtractTax = "0"
                  End If
                  strPriority = "1"

                  strAdjustmentKey = strCodeType & strPriority & strCalcBasis & strPeriods & strSubtractTax & "FN" & Format(intFundNo, "000") & "A"

                  intAdjNo = InStr(strAdjustmentKeyList, "#" & strAdjustmentKey)

                  If intAdjNo = 0 Then
                    ' The description falls back from the AVC fund name to the main fund name,
                    ' then to AVCSchemeRef, then to "AVC Pension".
                    strDescription = FindDescription(tmpFunds, CInt(drow("AVCFundNo")), "FundNo", "FundName")
                    If strDescription = "" Then
                      strDescription = FindDescription(tmpFunds, CInt(drow("FundNo")), "FundNo", "FundName")
                    End If
                    If strDescription = "" Then
                      strDescription = drow("AVCSchemeRef").ToString ' Reverts to pension type for labels. 
                    End If
                    If strDescription = "" Then
                      strDescription = strAttachType
                    End If
                    strDescription = SafeSQL(strDescription)
                    intCount = intCount + 1

                    tmpComPayDeds.LoadDataRow(New Object() {intCount, strDescription & " AVC Ees", CType(strCodeType, Int32), 1, intCount, CType(strPeriods, Int32), 6, "", "", CType(strCalcBasis, Int32), blnPercentOfBasicHours, blnPercentOfBasicHours, blnPercentOfBasicHours, blnPercentOfBasicHours, blnPercentOfBasicHours, blnPercentOfBasicHours, 1, strSubtractTax = "1", True, intFundNo, 0, 0, 0}, True)
                    strAdjustmentKeyList = strAdjustmentKeyList & "#" & strAdjustmentKey & Format(intCount, "000")
                    intAdjNo = intCount
                    intCount = intCount + 1
                    If CBool(drow("AVCERPercent")) = True Then
                      strCalcBasis = "01"
                      blnPercentOfBasicHours = True
                    Else
                      strCalcBasis = "06"
                      blnPercentOfBasicHours = False
                    End If
                    tmpComPayDeds.LoadDataRow(New Object() {intCount, strDescription & " AVC Ers", 4, 0, intCount, CType(strPeriods, Int32), 6, "", "", CType(strCalcBasis, Int32), blnPercentOfBasicHours, blnPercentOfBasicHours, blnPercentOfBasicHours, blnPercentOfBasicHours, blnPercentOfBasicHours, blnPercentOfBasicHours, 2, False, True, intFundNo, 0, 0, 0}, True)
                  Else
                    intAdjNo = Val(Mid(strAdjustmentKeyList, intAdjNo + intAdjNoOffset, 3))
                  End If
                  ' AVC employee rows leave LoLimit and HiLimit blank.
                  tmpEmpPayDeds.LoadDataRow(New Object() {intEmployeeNo, intAdjNo, drow("AVCEEContrib"), -CDec(drow("AVCEEYTD")), 0, "", ""}, True)
                  tmpEmpPayDeds.LoadDataRow(New Object() {intEmployeeNo, intAdjNo + 1, drow("AVCERContrib"), -CDec(drow("AVCERYTD")), 0, "", "", ""}, True)
                End If
              End If

              If drow("FAVCStatus").ToString = "A" Or drow("FAVCStatus").ToString = "T" Then
                intFundNo = GetSafeInt(drow("FAVCFundNo"))
                If CDec(drow("FAVCEEContrib")) <> 0 Or CDec(drow("FAVCEEYTD")) <> 0 Or _
                  CDec(drow("FAVCERContrib")) <> 0 Or CDec(drow("FAVCERYTD")) <> 0 Then

                  ' FSAVC always uses code type "03" and a key ending in "F"; otherwise it
                  ' follows the same steps as AVC.
                  strCodeType = "03" ' PPP
                  strPeriods = "0"
                  strAttachType = "FAVC Pension"

                  If CBool(drow("FAVCEEPercent")) = True Then
                    strCalcBasis = "01"
                    blnPercentOfBasicHours = True
                  Else
                    strCalcBasis = "06"
                    blnPercentOfBasicHours = False
                  End If
                  If CBool(drow("FAVCSubtractTax")) = True Then
                    strSubtractTax = "1"
                  Else
                    strSubtractTax = "0"
                  End If
                  strPriority = "1"

                  strAdjustmentKey = strCodeType & strPriority & strCalcBasis & strPeriods & strSubtractTax & "FN" & Format(intFundNo, "000") & "F"

                  intAdjNo = InStr(strAdjustmentKeyList, "#" & strAdjustmentKey)

                  If intAdjNo = 0 Then
                    strDescription = FindDescription(tmpFunds, CInt(drow("FAVCFundNo")), "FundNo", "FundName")
                    If strDescription = "" Then
                      strDescription = FindDescription(tmpFunds, CInt(drow("FundNo")), "FundNo", "FundName")
                    End If
                    If strDescription = "" Then
                      strDescription = drow("FAVCSchemeRef").ToString 'Uses fund name field or pension type for labels. 
                    End If
                    If strDescription = "" Then
                      strDescription = strAttachType
                    End If
                    strDescription = SafeSQL(strDescription)
                    intCount = intCount + 1

                    tmpComPayDeds.LoadDataRow(New Object() {intCount, strDescription & " FSAVC Ees", CType(strCodeType, Int32), 1, intCount, CType(strPeriods, Int32), 6, "", "", CType(strCalcBasis, Int32), blnPercentOfBasicHours, blnPercentOfBasicHours, blnPercentOfBasicHours, blnPercentOfBasicHours, blnPercentOfBasicHours, blnPercentOfBasicHours, 1, strSubtractTax = "1", True, intFundNo, 0, 0, 0}, True)
                    strAdjustmentKeyList = strAdjustmentKeyList & "#" & strAdjustmentKey & Format(intCount, "000")
                    intAdjNo = intCount
                    intCount = intCount + 1
                    If CBool(drow("FAVCERPercent")) = True Then
                      strCalcBasis = "01"
                      blnPercentOfBasicHours = True
                    Else
                      strCalcBasis = "06"
                      blnPercentOfBasicHours = False
                    End If
                    tmpComPayDeds.LoadDataRow(New Object() {intCount, strDescription & " FSAVC Ers", 4, 0, intCount, CType(strPeriods, Int32), 6, "", "", CType(strCalcBasis, Int32), blnPercentOfBasicHours, blnPercentOfBasicHours, blnPercentOfBasicHours, blnPercentOfBasicHours, blnPercentOfBasicHours, blnPercentOfBasicHours, 2, False, True, intFundNo, 0, 0, 0}, True)
                  Else
                    intAdjNo = Val(Mid(strAdjustmentKeyList, intAdjNo + intAdjNoOffset, 3))
                  End If
                  tmpEmpPayDeds.LoadDataRow(New Object() {intEmployeeNo, intAdjNo, drow("FAVCEEContrib"), -CDec(drow("FAVCEEYTD")), 0, "", "0"}, True)
                  tmpEmpPayDeds.LoadDataRow(New Object() {intEmployeeNo, intAdjNo + 1, drow("FAVCERContrib"), -CDec(drow("FAVCERYTD")), 0, "", "", ""}, True)
                End If
              End If

              If drow("STKHStatus").ToString = "A" Or drow("STKHStatus").ToString = "T" Then
                intFundNo = GetSafeInt(drow("STKHFundNo"))
                If CDec(drow("STKHEEContrib")) <> 0 Or CDec(drow("STKHEEYTD")) <> 0 Or _
                  CDec(drow("STKHERContrib")) <> 0 Or CDec(drow("STKHERYTD")) <> 0 Then

                  ' Stakeholder uses code type "03", a key ending in "S", and ReportGroup 12 for
                  ' Ees and 13 for Ers.
                  strCodeType = "03" ' PPP
                  strPeriods = "0"
                  strAttachType = "Stakeholder Pension"

                  If CBool(drow("STKHEEPercent")) = True Then
                    strCalcBasis = "01"
                    blnPercentOfBasicHours = True
                  Else
                    strCalcBasis = "06"
                    blnPercentOfBasicHours = False
                  End If
                  If CBool(drow("STKHSubtractTax")) = True Then
                    strSubtractTax = "1"
                  Else
                    strSubtractTax = "0"
                  End If
                  strPriority = "1"

                  strAdjustmentKey = strCodeType & strPriority & strCalcBasis & strPeriods & strSubtractTax & "FN" & Format(intFundNo, "000") & "S"

                  intAdjNo = InStr(strAdjustmentKeyList, "#" & strAdjustmentKey)

                  If intAdjNo = 0 Then
                    strDescription = FindDescription(tmpFunds, CInt(drow("STKHFundNo")), "FundNo", "FundName")
                    If strDescription = "" Then
                      strDescription = FindDescription(tmpFunds, CInt(drow("FundNo")), "FundNo", "FundName")
                    End If
                    If strDescription = "" Then
                      strDescription = drow("STKHSchemeRef").ToString 'Uses fund name field or pension type for labels. 
                    End If
                    If strDescription = "" Then
                      strDescription = strAttachType
                    End If
                    strDescription = SafeSQL(strDescription)
                    intCount = intCount + 1

                    tmpComPayDeds.LoadDataRow(New Object() {intCount, strDescription & " SH Ees", CType(strCodeType, Int32), 1, intCount, CType(strPeriods, Int32), 6, "", "", CType(strCalcBasis, Int32), blnPercentOfBasicHours, blnPercentOfBasicHours, blnPercentOfBasicHours, blnPercentOfBasicHours, blnPercentOfBasicHours, blnPercentOfBasicHours, 12, strSubtractTax = "1", True, intFundNo, 0, 0, 0}, True)
                    strAdjustmentKeyList = strAdjustmentKeyList & "#" & strAdjustmentKey & Format(intCount, "000")
                    intAdjNo = intCount
                    intCount = intCount + 1
                    If CBool(drow("STKHERPercent")) = True Then
                      strCalcBasis = "01"
                      blnPercentOfBasicHours = True
                    Else
                      strCalcBasis = "06"
                      blnPercentOfBasicHours = False
                    End If
                    tmpComPayDeds.LoadDataRow(New Object() {intCount, strDescription & " SH Ers", 4, 0, intCount, CType(strPeriods, Int32), 6, "", "", CType(strCalcBasis, Int32), blnPercentOfBasicHours, blnPercentOfBasicHours, blnPercentOfBasicHours, blnPercentOfBasicHours, blnPercentOfBasicHours, blnPercentOfBasicHours, 13, False, True, intFundNo, 0, 0, 0}, True)
                  Else
                    intAdjNo = Val(Mid(strAdjustmentKeyList, intAdjNo + intAdjNoOffset, 3))
                  End If
                  tmpEmpPayDeds.LoadDataRow(New Object() {intEmployeeNo, intAdjNo, drow("STKHEEContrib"), -CDec(drow("STKHEEYTD")), 0, "", ""}, True)
                  tmpEmpPayDeds.LoadDataRow(New Object() {intEmployeeNo, intAdjNo + 1, drow("STKHERContrib"), -CDec(drow("STKHERYTD")), 0, "", "", ""}, True)
                End If
              End If

              'Auto Enrolment Pension
              If drow("AUTOStatus").ToString = "A" Or drow("AUTOStatus").ToString = "T" Then
                ' For auto enrolment, ContEEContrib and ContERContrib become DefaultValue on the
                ' company codes. intSeq sets the ReportGroup pair; for example "SH" gives 12 and
                ' 13, as for stakeholder.
                intFundNo = GetSafeInt(drow("AutoFundNo"))
                Dim strAUTOName As String = ""
                Dim decContEEContrib As Decimal = GetSafeDecimal(drow("ContEEContrib"))
                Dim decContERContrib As Decimal = GetSafeDecimal(drow("ContERContrib"))
                Dim blnContEEPercent As Boolean = GetSafeBoolean(drow("ContEEPercent"))
                Dim blnContERPercent As Boolean = GetSafeBoolean(drow("ContERPercent"))
                Dim blnEmpNISavings As Boolean = GetSafeBoolean(drow("EmpNISavings"))
                Dim decEmpNISavingPercent As Decimal = GetSafeDecimal(drow("EmpNISavingPercent"))
                Dim intSeq As Integer
                strType = drow("AutoSchemeType").ToString
                If strType = "N" Then
                  strCodeType = "01" ' Normal Pension
                  strPeriods = "0"
                  strAttachType = "Auto Norm Pension"
                  strCSARef = ""
                  strIsDEO = ""
                  strAUTOName = "Auto Normal"
                  intSeq = 1
                ElseIf strType = "SH" Then
                  strCodeType = "03" 'PPP or Stakeholder
                  strPeriods = "0"
                  strAttachType = "Auto StakeHolder Pension"
                  strCSARef = ""
                  strIsDEO = ""
                  strAUTOName = "Auto SH"
                  intSeq = 12
                ElseIf strType = "SS" Then
                  strCodeType = "00"
                  strPeriods = "0"
                  strAttachType = "Auto Salary Sacrifice Pension"
                  strCSARef = ""
                  strIsDEO = ""
                  strPriority = ""
                  strAUTOName = "Auto SS"
                  intSeq = 1
                Else
                  strCodeType = "00" 'Not covered in DataStart
                  strPeriods = "0"
                  intSeq = 0
                End If
                ' Priority is always "1" here, replacing any value set in the branches above.
                strPriority = "1" ' UK Payroll doesn't need priority so just set to 1.
                If CDec(drow("AUTOEEContrib")) <> 0 Or CDec(drow("AUTOEEYTD")) <> 0 Or _
                     CDec(drow("AUTOERContrib")) <> 0 Or CDec(drow("AUTOERYTD")) <> 0 Then

                  ' The calculation basis comes from the fund's pension type: 7, 8 and 9 give
                  ' "09", and any other, such as 1, 2, 3 and 6, gives "10".
                  Select Case GetSafeInt(drow("PFCOContPensionType")) 'DataStart pension types are Final Salary, Money Purchase, Seperate Assets, Directors, Non-Qualifing, Seperate Assets DC Final Salary, Seperate Assets DC Money Purchase.
                    Case 7, 8, 9 ' SA
                      strCalcBasis = "09"
                    Case Else ' FS, MP, Directors, NonQualifing (1, 2, 3, 6) and any other type
                      strCalcBasis = "10"
                  End Select
                  If GetSafeBoolean(drow("PFCOSpecialTax")) Then
                    strSubtractTax = "1"
                  Else
                    strSubtractTax = "0"
                  End If
                  ' Same 13-character layout, ending in "A", or in "N" for an employee with NI
                  ' savings, whose codes are followed by the saving code, and found again with
                  ' intAdjNoOffset.
                  strAdjustmentKey = strCodeType & strPriority & strCalcBasis & strPeriods & strSubtractTax & "FN" & Format(intFundNo, "000") & IIf(blnEmpNISavings, "N", "A")
                  intAdjNo = InStr(strAdjustmentKeyList, "#" & strAdjustmentKey)
                  If intAdjNo = 0 Then
                    'Pension Ees
                    strDescription = FindDescription(tmpFunds, CInt(drow("AUTOFundNo")), "FundNo", "FundName")
                    If strDescription = "" Then
                      strDescription = FindDescription(tmpFunds, CInt(drow("FundNo")), "FundNo", "FundName")
                    End If
                    If strDescription = "" Then
                      strDescription = strAttachType
                    End If
                    strDescription = SafeSQL(strDescription)
                    intCount = intCount + 1

                    ' The auto Ees code carries ContEEContrib as DefaultValue and intSeq as
                    ' ReportGroup. The Ers code is Type 1, unlike other employer codes, and
                    ' carries ContERContrib and intSeq + 1.
                    tmpComPayDeds.LoadDataRow(New Object() {intCount, strDescription & " " & strAUTOName & " Ees", CType(strCodeType, Int32), 1, intCount, CType(strPeriods, Int32), 6, "", "", CType(strCalcBasis, Int32), blnContEEPercent, blnContEEPercent, blnContEEPercent, blnContEEPercent, blnContEEPercent, blnContEEPercent, intSeq, strSubtractTax = "1", True, intFundNo, decContEEContrib, 0, 0}, True)
                    strAdjustmentKeyList = strAdjustmentKeyList & "#" & strAdjustmentKey & Format(intCount, "000")
                    intAdjNo = intCount
                    intCount = intCount + 1
                    tmpComPayDeds.LoadDataRow(New Object() {intCount, strDescription & " " & strAUTOName & " Ers", 4, 1, intCount, CType(strPeriods, Int32), 6, "", "", CType(strCalcBasis, Int32), blnContERPercent, blnContERPercent, blnContERPercent, blnContERPercent, blnContERPercent, blnContERPercent, (intSeq + 1), False, True, intFundNo, decContERContrib, 0, 0}, True)

                    ' With NI savings a third code follows at intAdjNo + 2. It is Category 4,
                    ' Type 1 and basis 2, has every percentage flag True, takes
                    ' EmpNISavingPercent as DefaultValue and sets ErsNISaving. A second key
                    ' entry is also added, holding the Ers number.
                    If blnEmpNISavings Then ' This is for Part3 of the EA Project : i.e if an employee subject to AE decides not to be contracted out state scheme rebate.
                      strAdjustmentKeyList = strAdjustmentKeyList & "#" & strAdjustmentKey & Format(intCount, "000")
                      intCount = intCount + 1
                      tmpComPayDeds.LoadDataRow(New Object() {intCount, strDescription & " " & strAUTOName & " Ers Saving", 4, 1, intCount, 0, 6, "", "", 2 _
                                           , True, True, True, True, True, True, 2, False, True, intFundNo, decEmpNISavingPercent _
                                           , 0, 0, False, False, blnEmpNISavings}, True)

                    End If
                  Else
                    intAdjNo = Val(Mid(strAdjustmentKeyList, intAdjNo + intAdjNoOffset, 3))
                  End If

                  ' Standard holds the contribution only when it is flagged as a percentage, and
                  ' 0 otherwise. Year-to-date values are negated.
                  tmpEmpPayDeds.LoadDataRow(New Object() {intEmployeeNo, intAdjNo, IIf(CBool(drow("AutoEEPercent")) = True, drow("AutoEEContrib"), 0), -CDec(drow("AUTOEEYTD")), 0, "", ""}, True)
                  tmpEmpPayDeds.LoadDataRow(New Object() {intEmployeeNo, intAdjNo + 1, IIf(CBool(drow("AUTOERPercent")) = True, drow("AUTOERContrib"), 0), -CDec(drow("AUTOERYTD")), 0, "", "", ""}, True)
                  If blnEmpNISavings Then ' This is for Part3 of the EA Project : i.e if an employee subject to AE decides not to be contracted out state scheme rebate.
                    ' The NI saving row takes the percentage as Standard and AutoNISavingYTD as
                    ' ValueTodate without negating it.
                    tmpEmpPayDeds.LoadDataRow(New Object() {intEmployeeNo, intAdjNo + 2, GetSafeDecimal(drow("EmpNISavingPercent")), GetSafeDecimal(drow("AutoNISavingYTD")), 0, "", "", ""}, True)
                  End If
                End If
              End If

            Next
          Catch ex As Exception
            ' The pension loop stops at the failing row and the error is logged; the padding and
            ' write passes still run.
            ExceptionLogger.LogException(ex)
            blnReturnStatus = False
          End Try

        End If
        'Added to cope with rate factor narrartive error.
        intRateRange = 1
        ' Pads strFactorValues to 12 slots (84 characters) with zero multipliers. Each padded slot adds
        ' a factor row with narrative 3 and value 0. Example: with 3 slots in use, factors 4 to
        ' 12 are added; with 12 or more, nothing is added.
        While strFactorValues.Length < 84 '12 LenRate
          strFactorValues = strFactorValues & "000000#"
          intRateRange = strFactorValues.Length / 7
          tmpCompFactors.LoadDataRow(New Object() {intRateRange, 3, 0}, True)
        End While

        ' Each pass takes m_DALService.InputData and gives it a copy of one built table. It
        ' names the write through DataRequirement and sets the company, then hands over each row
        ' as CurrentRow and calls ProcessData.
        arrPayDeds = m_DALService.InputData

        arrPayDeds.DataTable = New DataTable
        arrPayDeds.DataTable = tmpComPayDeds.Copy

        arrPayDeds.DataRequirement = "WRITECOMPANYPAYDEDS"
        arrPayDeds.Company = m_Company

        ' Each row has its own Try: a failing row is logged and sets the result to False, and
        ' the remaining rows are still written.
        For Each dRow As DataRow In arrPayDeds.DataTable.Rows
          Try
            m_DALService.CurrentRow = dRow
            m_DALService.ProcessData()

          Catch ex As Exception
            ExceptionLogger.LogException(ex)
            blnReturnStatus = False
          End Try
        Next
        arrPayDeds = Nothing

        ' Employee standard deductions are sent after the company codes whose AdjustmentNo
        ' values they carry.
        arrCompPayAdjustments = m_DALService.InputData
        arrCompPayAdjustments.DataTable = New DataTable
        arrCompPayAdjustments.DataTable = tmpEmpPayDeds.Copy

        arrCompPayAdjustments.DataRequirement = "WRITEEMPLOYEESTANDARDPAYDEDS"
        arrCompPayAdjustments.Company = m_Company

        For Each dRow As DataRow In arrCompPayAdjustments.DataTable.Rows
          Try
            m_DALService.CurrentRow = dRow
            m_DALService.ProcessData()
          Catch ex As Exception
            ExceptionLogger.LogException(ex)
            blnReturnStatus = False
          End Try
        Next
        arrCompPayAdjustments = Nothing

        ' Narratives are sent before the rates and factors that name them through NarrativeNo.
        arrCompRateFacNarrs = m_DALService.InputData

        arrCompRateFacNarrs.DataTable = New DataTable
        arrCompRateFacNarrs.DataTable = tmpCompRateFacNarrs.Copy

        arrCompRateFacNarrs.DataRequirement = "WRITECOMPANYRATEFACTORNARRATIVES2"
        arrCompRateFacNarrs.Company = m_Company

        For Each dRow As DataRow In arrCompRateFacNarrs.DataTable.Rows
          Try
            m_DALService.CurrentRow = dRow
            m_DALService.ProcessData()
          Catch ex As Exception
            ExceptionLogger.LogException(ex)
            blnReturnStatus = False
          End Try
        Next
        arrCompRateFacNarrs = Nothing

        ' Company rates, one per pay code slot in strRatePayCodes.
        arrCompRates = m_DALService.InputData

        arrCompRates.DataTable = New DataTable
        arrCompRates.DataTable = tmpCompRates.Copy

        arrCompRates.DataRequirement = "WRITECOMPANYRATES"
        arrCompRates.Company = m_Company

        For Each dRow As DataRow In arrCompRates.DataTable.Rows
          Try
            m_DALService.CurrentRow = dRow
            m_DALService.ProcessData()
          Catch ex As Exception
            ExceptionLogger.LogException(ex)
            blnReturnStatus = False
          End Try
        Next
        arrCompRates = Nothing

        ' Company factors, one per multiplier slot plus the padding rows.
        arrCompFactors = m_DALService.InputData

        arrCompFactors.DataTable = New DataTable
        arrCompFactors.DataTable = tmpCompFactors.Copy

        arrCompFactors.DataRequirement = "WRITECOMPANYFACTORS2"
        arrCompFactors.Company = m_Company

        For Each dRow As DataRow In arrCompFactors.DataTable.Rows
          Try
            m_DALService.CurrentRow = dRow
            m_DALService.ProcessData()
          Catch ex As Exception
            ExceptionLogger.LogException(ex)
            blnReturnStatus = False
          End Try
        Next
        arrCompFactors = Nothing

        ' Employee hours rates go last, after the rates and factors that their RateNo and
        ' FactorNo point at.
        arrEmployeeAdjustments = m_DALService.InputData

        arrEmployeeAdjustments.DataTable = New DataTable
        arrEmployeeAdjustments.DataTable = tmpEmpRates.Copy

        arrEmployeeAdjustments.DataRequirement = "WRITERATES"
        arrEmployeeAdjustments.Company = m_Company

        For Each dRow As DataRow In arrEmployeeAdjustments.DataTable.Rows
          Try
            m_DALService.CurrentRow = dRow
            m_DALService.ProcessData()

          Catch ex As Exception
            ExceptionLogger.LogException(ex)
            blnReturnStatus = False
          End Try
        Next
        arrEmployeeAdjustments = Nothing

      Catch ex As Exception
        ' An exception thrown outside the inner blocks ends this section, and rows not yet sent
        ' are never written.
        ExceptionLogger.LogException(ex)
        blnReturnStatus = False
      End Try
    End If

    ' Each local table is cleared and disposed. A failure here is logged but leaves the result
    ' unchanged. m_CompPayDeds and m_EmployVAR are class fields and are not released here.
    Try
      If tmpComPayDeds IsNot Nothing Then
        tmpComPayDeds.Clear()
        tmpComPayDeds.Dispose()
      End If
      If tmpEmpPayDeds IsNot Nothing Then
        tmpEmpPayDeds.Clear()
        tmpEmpPayDeds.Dispose()
      End If
      If tmpCompRates IsNot Nothing Then
        tmpCompRates.Clear()
        tmpCompRates.Dispose()
      End If
      If tmpCompFactors IsNot Nothing Then
        tmpCompFactors.Clear()
        tmpCompFactors.Dispose()
      End If
      If tmpCompRateFacNarrs IsNot Nothing Then
        tmpCompRateFacNarrs.Clear()
        tmpCompRateFacNarrs.Dispose()
      End If
      If tmpEmpRates IsNot Nothing Then
        tmpEmpRates.Clear()
        tmpEmpRates.Dispose()
      End If
      If tmpEmployeeRates IsNot Nothing Then
        tmpEmployeeRates.Clear()
        tmpEmployeeRates.Dispose()
      End If

      If tmpAuthorities IsNot Nothing Then
        tmpAuthorities.Clear()
        tmpAuthorities.Dispose()
      End If

      If tmpFunds IsNot Nothing Then
        tmpFunds.Clear()
        tmpFunds.Dispose()
      End If

      If tmpAttachments IsNot Nothing Then
        tmpAttachments.Clear()
        tmpAttachments.Dispose()
      End If

      If tmpPENs IsNot Nothing Then
        tmpPENs.Clear()
        tmpPENs.Dispose()
      End If

    Catch ex As Exception
      ExceptionLogger.LogException(ex)
    End Try

    ' No read follows the write passes, so a False set by any write row, or kept from an earlier
    ' section, is what the caller receives.
    WritePayDedsTables = blnReturnStatus And blnEarlierStatus

  End Function

End Class
