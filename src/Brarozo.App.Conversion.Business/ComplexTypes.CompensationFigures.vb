Imports Brarozo.App.Conversion.ExceptionHandler
Imports Brarozo.App.Conversion.Common
Imports Brarozo.App.Conversion.DAL

Partial Public Class ComplexTypes
    Implements IFlow

#Region "Methods"


    ''' <summary>
    ''' Sums eight payment and reclaim amounts per tax month from the rows fetched for
    ''' "GetCompFigures", then writes the sums as one 120-column summary row through m_DALService
    ''' under the "WRITECOMPFIGS" requirement. A row whose Freq is "M" is keyed by its own period.
    ''' Any other row has its period number folded into months 1 to 12, four consecutive periods to
    ''' a month. The first row seen for a month is stored in CompCompTable as that month's base, and
    ''' each later row for the month is added into it column by column. The totals are then copied
    ''' into 1-based ArrayLists, placed by position into the output row, and handed row by row to
    ''' ProcessData.
    ''' </summary>
    Private Function WriteCompFigs() As Boolean
        ' Starts True and is only ever set to False, either by GetPMEntities' result or by a
        ' caught exception. One failing row therefore marks the whole run False, even though every
        ' other row is still summed and the summary is still written.
        Dim status As Boolean = True

        Dim dr As DataRow

        ' Scratch values shared by every row and every month bucket. Each is reloaded from the
        ' stored bucket row just before this row's amount is added, so a value left over from an
        ' earlier row or month never leaks into the next sum. Their starting 0.0 is never read.
        Dim SMPTotal1 As Decimal = 0.0
        Dim SMPRTotal1 As Decimal = 0.0
        Dim SSPTotal1 As Decimal = 0.0
        Dim SSPRTotal1 As Decimal = 0.0
        Dim SAPTotal1 As Decimal = 0.0
        Dim SAPRTotal1 As Decimal = 0.0
        Dim ASPPTotal1 As Decimal = 0.0
        Dim ASPPRTotal1 As Decimal = 0.0

        ' The 12 passed here is a capacity, not a count, so each list starts with no elements and
        ' can't be indexed yet. The fill loop further down gives them their slots, and the lists
        ' grow past 12 on their own.
        Dim SMPTotalArr As New ArrayList(12)
        Dim SMPRTotalArr As New ArrayList(12)
        Dim SSPTotalArr As New ArrayList(12)
        Dim SSPRTotalArr As New ArrayList(12)
        Dim SAPTotalArr As New ArrayList(12)
        Dim SAPRTotalArr As New ArrayList(12)
        Dim ASPPTotalArr As New ArrayList(12)
        Dim ASPPRTotalArr As New ArrayList(12)

        ' Enumerating CompCompTable yields key/value pairs. The key is a month string and the
        ' value is the DataRow holding that month's running totals.
        Dim amntEntry As DictionaryEntry

        Dim OutputDT As DataTable
        Dim i As Integer = 0
        ' Holds the output values in exactly the order OutputDT's columns are added. LoadDataRow
        ' assigns them by position, not by name.
        Dim rowArgs() As Object

        Try

            ' The returned status gates everything below. When it is False, nothing is read or
            ' written and the method returns False. Otherwise the fetched rows are read from
            ' m_DALService.OutputData.
            status = GetPMEntities("GetCompFigures", Nothing)

            If status Then

                With m_DALService
                    ' With zero rows the summing loop is skipped, but the code after it still
                    ' builds and writes a summary row in which every figure is 0.
                    If .OutputData.DataTable.Rows.Count > 0 Then
                        ' The loop walks and stores rows of this copy, so the rows kept as month
                        ' bases and added into belong to m_CompTable, not to the table held by
                        ' OutputData.
                        m_CompTable = .OutputData.DataTable.Copy

                        For Each dr In m_CompTable.Rows
                            ' Each source row has its own Try. A bad value, such as a DBNull or
                            ' non-numeric amount or a Prd that won't convert to Integer, drops
                            ' only that row. If the failure comes partway through the eight
                            ' additions, the columns already updated keep this row's amount.
                            Try
                                ' Freq is compared upper-cased, so "m" also counts as monthly. A
                                ' DBNull Freq turns into an empty string, so a blank frequency
                                ' takes the four-period grouping path below.
                                If dr("Freq").ToString.ToUpper = "M" Then
                                    ' The monthly key is the period's text as stored, while the
                                    ' grouping path uses the keys "1" to "12". The two kinds of
                                    ' row share a bucket only when Prd renders as one of those
                                    ' exact strings; for example, a monthly Prd of 7 becomes "7"
                                    ' and joins periods 25 to 28. A Prd that isn't an integer
                                    ' throws when it would be stored, dropping the row as on the
                                    ' grouping path; an integer outside 0 to 12 makes the copy
                                    ' into the ArrayLists throw further down.
                                    If CompCompTable.ContainsKey(dr("Prd").ToString) Then

                                        ' Every column follows the same read-add-write pattern:
                                        ' take the bucket's current total, add this row's value,
                                        ' and write the sum back. Example: a stored SMPTP of
                                        ' 100.00 and this row's 25.50 leave 125.50 in the bucket.
                                        SMPTotal1 = CType(CompCompTableRow(dr("Prd").ToString)("SMPTP"), Decimal)
                                        SMPTotal1 = SMPTotal1 + CType(dr("SMPTP"), Decimal)
                                        CompCompTableRow(dr("Prd").ToString)("SMPTP") = SMPTotal1

                                        ' The reclaimed amount is summed separately from the paid
                                        ' amount, so the two can be written to their own output
                                        ' columns.
                                        SMPRTotal1 = CType(CompCompTableRow(dr("Prd").ToString)("SMPRecTP"), Decimal)
                                        SMPRTotal1 = SMPRTotal1 + CType(dr("SMPRecTP"), Decimal)
                                        CompCompTableRow(dr("Prd").ToString)("SMPRecTP") = SMPRTotal1

                                        ' SSPTotal1 and SSPRTotal1 carry the SPPTP and SPPRecTP
                                        ' columns. Further down, their lists are placed into the
                                        ' SPPTotal and SPPReclaimed output columns.
                                        SSPTotal1 = CType(CompCompTableRow(dr("Prd").ToString)("SPPTP"), Decimal)
                                        SSPTotal1 = SSPTotal1 + CType(dr("SPPTP"), Decimal)
                                        CompCompTableRow(dr("Prd").ToString)("SPPTP") = SSPTotal1

                                        SSPRTotal1 = CType(CompCompTableRow(dr("Prd").ToString)("SPPRecTP"), Decimal)
                                        SSPRTotal1 = SSPRTotal1 + CType(dr("SPPRecTP"), Decimal)
                                        CompCompTableRow(dr("Prd").ToString)("SPPRecTP") = SSPRTotal1

                                        SAPTotal1 = CType(CompCompTableRow(dr("Prd").ToString)("SAPTP"), Decimal)
                                        SAPTotal1 = SAPTotal1 + CType(dr("SAPTP"), Decimal)
                                        CompCompTableRow(dr("Prd").ToString)("SAPTP") = SAPTotal1

                                        SAPRTotal1 = CType(CompCompTableRow(dr("Prd").ToString)("SAPRecTP"), Decimal)
                                        SAPRTotal1 = SAPRTotal1 + CType(dr("SAPRecTP"), Decimal)
                                        CompCompTableRow(dr("Prd").ToString)("SAPRecTP") = SAPRTotal1

                                        ' ASPPTP and ASPPRecTP are summed last. Like every other
                                        ' column, each is converted to Decimal, so a DBNull here
                                        ' throws and is caught by this row's Try.
                                        ASPPTotal1 = CType(CompCompTableRow(dr("Prd").ToString)("ASPPTP"), Decimal)
                                        ASPPTotal1 = ASPPTotal1 + CType(dr("ASPPTP"), Decimal)
                                        CompCompTableRow(dr("Prd").ToString)("ASPPTP") = ASPPTotal1

                                        ASPPRTotal1 = CType(CompCompTableRow(dr("Prd").ToString)("ASPPRecTP"), Decimal)
                                        ASPPRTotal1 = ASPPRTotal1 + CType(dr("ASPPRecTP"), Decimal)
                                        CompCompTableRow(dr("Prd").ToString)("ASPPRecTP") = ASPPRTotal1

                                    Else
                                        ' The first row for a period is stored itself, not a copy
                                        ' of its values. Its eight amounts become the starting
                                        ' totals, and later rows for the same key are added into
                                        ' it.
                                        CompCompTable.Add(CType(dr("Prd"), Integer).ToString, dr)
                                    End If
                                Else
                                    ' Every non-"M" row is grouped by four consecutive period
                                    ' numbers: month n covers periods 4n−3 to 4n. Example: period
                                    ' 27 matches the case for 25 to 28 and goes to key "7". A
                                    ' DBNull or non-numeric Prd throws here and is caught by the
                                    ' row's Try.
                                    Select Case CType(dr("Prd"), Integer)
                                        ' Periods 1 to 4 go to month "1". Each case below repeats
                                        ' this same shape, and only the target key changes.
                                        Case 1, 2, 3, 4
                                            ' Monthly rows and grouped rows test the same keys, so
                                            ' a monthly period 1 and periods 1 to 4 from other
                                            ' rows all add into one bucket.
                                            If CompCompTable.ContainsKey("1") Then

                                                ' Fixed key "1" in place of the row's own Prd, so
                                                ' all four periods land in one month.
                                                SMPTotal1 = CType(CompCompTableRow("1")("SMPTP"), Decimal)
                                                SMPTotal1 = SMPTotal1 + CType(dr("SMPTP"), Decimal)
                                                CompCompTableRow("1")("SMPTP") = SMPTotal1

                                                SMPRTotal1 = CType(CompCompTableRow("1")("SMPRecTP"), Decimal)
                                                SMPRTotal1 = SMPRTotal1 + CType(dr("SMPRecTP"), Decimal)
                                                CompCompTableRow("1")("SMPRecTP") = SMPRTotal1

                                                SSPTotal1 = CType(CompCompTableRow("1")("SPPTP"), Decimal)
                                                SSPTotal1 = SSPTotal1 + CType(dr("SPPTP"), Decimal)
                                                CompCompTableRow("1")("SPPTP") = SSPTotal1

                                                SSPRTotal1 = CType(CompCompTableRow("1")("SPPRecTP"), Decimal)
                                                SSPRTotal1 = SSPRTotal1 + CType(dr("SPPRecTP"), Decimal)
                                                CompCompTableRow("1")("SPPRecTP") = SSPRTotal1

                                                SAPTotal1 = CType(CompCompTableRow("1")("SAPTP"), Decimal)
                                                SAPTotal1 = SAPTotal1 + CType(dr("SAPTP"), Decimal)
                                                CompCompTableRow("1")("SAPTP") = SAPTotal1

                                                SAPRTotal1 = CType(CompCompTableRow("1")("SAPRecTP"), Decimal)
                                                SAPRTotal1 = SAPRTotal1 + CType(dr("SAPRecTP"), Decimal)
                                                CompCompTableRow("1")("SAPRecTP") = SAPRTotal1

                                                ASPPTotal1 = CType(CompCompTableRow("1")("ASPPTP"), Decimal)
                                                ASPPTotal1 = ASPPTotal1 + CType(dr("ASPPTP"), Decimal)
                                                CompCompTableRow("1")("ASPPTP") = ASPPTotal1

                                                ASPPRTotal1 = CType(CompCompTableRow("1")("ASPPRecTP"), Decimal)
                                                ASPPRTotal1 = ASPPRTotal1 + CType(dr("ASPPRecTP"), Decimal)
                                                CompCompTableRow("1")("ASPPRecTP") = ASPPRTotal1

                                            Else
                                                ' The first row from periods 1 to 4 becomes month
                                                ' 1's base row.
                                                CompCompTable.Add("1", dr)
                                            End If
                                        ' Periods 5 to 8 go to month "2". Example: period 6 adds
                                        ' into key "2".
                                        Case 5, 6, 7, 8
                                            If CompCompTable.ContainsKey("2") Then

                                                SMPTotal1 = CType(CompCompTableRow("2")("SMPTP"), Decimal)
                                                SMPTotal1 = SMPTotal1 + CType(dr("SMPTP"), Decimal)
                                                CompCompTableRow("2")("SMPTP") = SMPTotal1

                                                SMPRTotal1 = CType(CompCompTableRow("2")("SMPRecTP"), Decimal)
                                                SMPRTotal1 = SMPRTotal1 + CType(dr("SMPRecTP"), Decimal)
                                                CompCompTableRow("2")("SMPRecTP") = SMPRTotal1

                                                SSPTotal1 = CType(CompCompTableRow("2")("SPPTP"), Decimal)
                                                SSPTotal1 = SSPTotal1 + CType(dr("SPPTP"), Decimal)
                                                CompCompTableRow("2")("SPPTP") = SSPTotal1

                                                SSPRTotal1 = CType(CompCompTableRow("2")("SPPRecTP"), Decimal)
                                                SSPRTotal1 = SSPRTotal1 + CType(dr("SPPRecTP"), Decimal)
                                                CompCompTableRow("2")("SPPRecTP") = SSPRTotal1

                                                SAPTotal1 = CType(CompCompTableRow("2")("SAPTP"), Decimal)
                                                SAPTotal1 = SAPTotal1 + CType(dr("SAPTP"), Decimal)
                                                CompCompTableRow("2")("SAPTP") = SAPTotal1

                                                SAPRTotal1 = CType(CompCompTableRow("2")("SAPRecTP"), Decimal)
                                                SAPRTotal1 = SAPRTotal1 + CType(dr("SAPRecTP"), Decimal)
                                                CompCompTableRow("2")("SAPRecTP") = SAPRTotal1

                                                ASPPTotal1 = CType(CompCompTableRow("2")("ASPPTP"), Decimal)
                                                ASPPTotal1 = ASPPTotal1 + CType(dr("ASPPTP"), Decimal)
                                                CompCompTableRow("2")("ASPPTP") = ASPPTotal1

                                                ASPPRTotal1 = CType(CompCompTableRow("2")("ASPPRecTP"), Decimal)
                                                ASPPRTotal1 = ASPPRTotal1 + CType(dr("ASPPRecTP"), Decimal)
                                                CompCompTableRow("2")("ASPPRecTP") = ASPPRTotal1

                                            Else
                                                CompCompTable.Add("2", dr)
                                            End If
                                        ' Periods 9 to 12 go to month "3".
                                        Case 9, 10, 11, 12
                                            If CompCompTable.ContainsKey("3") Then

                                                SMPTotal1 = CType(CompCompTableRow("3")("SMPTP"), Decimal)
                                                SMPTotal1 = SMPTotal1 + CType(dr("SMPTP"), Decimal)
                                                CompCompTableRow("3")("SMPTP") = SMPTotal1

                                                SMPRTotal1 = CType(CompCompTableRow("3")("SMPRecTP"), Decimal)
                                                SMPRTotal1 = SMPRTotal1 + CType(dr("SMPRecTP"), Decimal)
                                                CompCompTableRow("3")("SMPRecTP") = SMPRTotal1

                                                SSPTotal1 = CType(CompCompTableRow("3")("SPPTP"), Decimal)
                                                SSPTotal1 = SSPTotal1 + CType(dr("SPPTP"), Decimal)
                                                CompCompTableRow("3")("SPPTP") = SSPTotal1

                                                SSPRTotal1 = CType(CompCompTableRow("3")("SPPRecTP"), Decimal)
                                                SSPRTotal1 = SSPRTotal1 + CType(dr("SPPRecTP"), Decimal)
                                                CompCompTableRow("3")("SPPRecTP") = SSPRTotal1

                                                SAPTotal1 = CType(CompCompTableRow("3")("SAPTP"), Decimal)
                                                SAPTotal1 = SAPTotal1 + CType(dr("SAPTP"), Decimal)
                                                CompCompTableRow("3")("SAPTP") = SAPTotal1

                                                SAPRTotal1 = CType(CompCompTableRow("3")("SAPRecTP"), Decimal)
                                                SAPRTotal1 = SAPRTotal1 + CType(dr("SAPRecTP"), Decimal)
                                                CompCompTableRow("3")("SAPRecTP") = SAPRTotal1

                                                ASPPTotal1 = CType(CompCompTableRow("3")("ASPPTP"), Decimal)
                                                ASPPTotal1 = ASPPTotal1 + CType(dr("ASPPTP"), Decimal)
                                                CompCompTableRow("3")("ASPPTP") = ASPPTotal1

                                                ASPPRTotal1 = CType(CompCompTableRow("3")("ASPPRecTP"), Decimal)
                                                ASPPRTotal1 = ASPPRTotal1 + CType(dr("ASPPRecTP"), Decimal)
                                                CompCompTableRow("3")("ASPPRecTP") = ASPPRTotal1

                                            Else
                                                CompCompTable.Add("3", dr)
                                            End If
                                        ' Periods 13 to 16 go to month "4".
                                        Case 13, 14, 15, 16
                                            If CompCompTable.ContainsKey("4") Then

                                                SMPTotal1 = CType(CompCompTableRow("4")("SMPTP"), Decimal)
                                                SMPTotal1 = SMPTotal1 + CType(dr("SMPTP"), Decimal)
                                                CompCompTableRow("4")("SMPTP") = SMPTotal1

                                                SMPRTotal1 = CType(CompCompTableRow("4")("SMPRecTP"), Decimal)
                                                SMPRTotal1 = SMPRTotal1 + CType(dr("SMPRecTP"), Decimal)
                                                CompCompTableRow("4")("SMPRecTP") = SMPRTotal1

                                                SSPTotal1 = CType(CompCompTableRow("4")("SPPTP"), Decimal)
                                                SSPTotal1 = SSPTotal1 + CType(dr("SPPTP"), Decimal)
                                                CompCompTableRow("4")("SPPTP") = SSPTotal1

                                                SSPRTotal1 = CType(CompCompTableRow("4")("SPPRecTP"), Decimal)
                                                SSPRTotal1 = SSPRTotal1 + CType(dr("SPPRecTP"), Decimal)
                                                CompCompTableRow("4")("SPPRecTP") = SSPRTotal1

                                                SAPTotal1 = CType(CompCompTableRow("4")("SAPTP"), Decimal)
                                                SAPTotal1 = SAPTotal1 + CType(dr("SAPTP"), Decimal)
                                                CompCompTableRow("4")("SAPTP") = SAPTotal1

                                                SAPRTotal1 = CType(CompCompTableRow("4")("SAPRecTP"), Decimal)
                                                SAPRTotal1 = SAPRTotal1 + CType(dr("SAPRecTP"), Decimal)
                                                CompCompTableRow("4")("SAPRecTP") = SAPRTotal1

                                                ASPPTotal1 = CType(CompCompTableRow("4")("ASPPTP"), Decimal)
                                                ASPPTotal1 = ASPPTotal1 + CType(dr("ASPPTP"), Decimal)
                                                CompCompTableRow("4")("ASPPTP") = ASPPTotal1

                                                ASPPRTotal1 = CType(CompCompTableRow("4")("ASPPRecTP"), Decimal)
                                                ASPPRTotal1 = ASPPRTotal1 + CType(dr("ASPPRecTP"), Decimal)
                                                CompCompTableRow("4")("ASPPRecTP") = ASPPRTotal1

                                            Else
                                                CompCompTable.Add("4", dr)
                                            End If
                                        ' Periods 17 to 20 go to month "5".
                                        Case 17, 18, 19, 20
                                            If CompCompTable.ContainsKey("5") Then

                                                SMPTotal1 = CType(CompCompTableRow("5")("SMPTP"), Decimal)
                                                SMPTotal1 = SMPTotal1 + CType(dr("SMPTP"), Decimal)
                                                CompCompTableRow("5")("SMPTP") = SMPTotal1

                                                SMPRTotal1 = CType(CompCompTableRow("5")("SMPRecTP"), Decimal)
                                                SMPRTotal1 = SMPRTotal1 + CType(dr("SMPRecTP"), Decimal)
                                                CompCompTableRow("5")("SMPRecTP") = SMPRTotal1

                                                SSPTotal1 = CType(CompCompTableRow("5")("SPPTP"), Decimal)
                                                SSPTotal1 = SSPTotal1 + CType(dr("SPPTP"), Decimal)
                                                CompCompTableRow("5")("SPPTP") = SSPTotal1

                                                SSPRTotal1 = CType(CompCompTableRow("5")("SPPRecTP"), Decimal)
                                                SSPRTotal1 = SSPRTotal1 + CType(dr("SPPRecTP"), Decimal)
                                                CompCompTableRow("5")("SPPRecTP") = SSPRTotal1

                                                SAPTotal1 = CType(CompCompTableRow("5")("SAPTP"), Decimal)
                                                SAPTotal1 = SAPTotal1 + CType(dr("SAPTP"), Decimal)
                                                CompCompTableRow("5")("SAPTP") = SAPTotal1

                                                SAPRTotal1 = CType(CompCompTableRow("5")("SAPRecTP"), Decimal)
                                                SAPRTotal1 = SAPRTotal1 + CType(dr("SAPRecTP"), Decimal)
                                                CompCompTableRow("5")("SAPRecTP") = SAPRTotal1

                                                ASPPTotal1 = CType(CompCompTableRow("5")("ASPPTP"), Decimal)
                                                ASPPTotal1 = ASPPTotal1 + CType(dr("ASPPTP"), Decimal)
                                                CompCompTableRow("5")("ASPPTP") = ASPPTotal1

                                                ASPPRTotal1 = CType(CompCompTableRow("5")("ASPPRecTP"), Decimal)
                                                ASPPRTotal1 = ASPPRTotal1 + CType(dr("ASPPRecTP"), Decimal)
                                                CompCompTableRow("5")("ASPPRecTP") = ASPPRTotal1

                                            Else
                                                CompCompTable.Add("5", dr)
                                            End If
                                        ' Periods 21 to 24 go to month "6".
                                        Case 21, 22, 23, 24
                                            If CompCompTable.ContainsKey("6") Then

                                                SMPTotal1 = CType(CompCompTableRow("6")("SMPTP"), Decimal)
                                                SMPTotal1 = SMPTotal1 + CType(dr("SMPTP"), Decimal)
                                                CompCompTableRow("6")("SMPTP") = SMPTotal1

                                                SMPRTotal1 = CType(CompCompTableRow("6")("SMPRecTP"), Decimal)
                                                SMPRTotal1 = SMPRTotal1 + CType(dr("SMPRecTP"), Decimal)
                                                CompCompTableRow("6")("SMPRecTP") = SMPRTotal1

                                                SSPTotal1 = CType(CompCompTableRow("6")("SPPTP"), Decimal)
                                                SSPTotal1 = SSPTotal1 + CType(dr("SPPTP"), Decimal)
                                                CompCompTableRow("6")("SPPTP") = SSPTotal1

                                                SSPRTotal1 = CType(CompCompTableRow("6")("SPPRecTP"), Decimal)
                                                SSPRTotal1 = SSPRTotal1 + CType(dr("SPPRecTP"), Decimal)
                                                CompCompTableRow("6")("SPPRecTP") = SSPRTotal1

                                                SAPTotal1 = CType(CompCompTableRow("6")("SAPTP"), Decimal)
                                                SAPTotal1 = SAPTotal1 + CType(dr("SAPTP"), Decimal)
                                                CompCompTableRow("6")("SAPTP") = SAPTotal1

                                                SAPRTotal1 = CType(CompCompTableRow("6")("SAPRecTP"), Decimal)
                                                SAPRTotal1 = SAPRTotal1 + CType(dr("SAPRecTP"), Decimal)
                                                CompCompTableRow("6")("SAPRecTP") = SAPRTotal1

                                                ASPPTotal1 = CType(CompCompTableRow("6")("ASPPTP"), Decimal)
                                                ASPPTotal1 = ASPPTotal1 + CType(dr("ASPPTP"), Decimal)
                                                CompCompTableRow("6")("ASPPTP") = ASPPTotal1

                                                ASPPRTotal1 = CType(CompCompTableRow("6")("ASPPRecTP"), Decimal)
                                                ASPPRTotal1 = ASPPRTotal1 + CType(dr("ASPPRecTP"), Decimal)
                                                CompCompTableRow("6")("ASPPRecTP") = ASPPRTotal1

                                            Else
                                                CompCompTable.Add("6", dr)
                                            End If
                                        ' Periods 25 to 28 go to month "7".
                                        Case 25, 26, 27, 28
                                            If CompCompTable.ContainsKey("7") Then

                                                SMPTotal1 = CType(CompCompTableRow("7")("SMPTP"), Decimal)
                                                SMPTotal1 = SMPTotal1 + CType(dr("SMPTP"), Decimal)
                                                CompCompTableRow("7")("SMPTP") = SMPTotal1

                                                SMPRTotal1 = CType(CompCompTableRow("7")("SMPRecTP"), Decimal)
                                                SMPRTotal1 = SMPRTotal1 + CType(dr("SMPRecTP"), Decimal)
                                                CompCompTableRow("7")("SMPRecTP") = SMPRTotal1

                                                SSPTotal1 = CType(CompCompTableRow("7")("SPPTP"), Decimal)
                                                SSPTotal1 = SSPTotal1 + CType(dr("SPPTP"), Decimal)
                                                CompCompTableRow("7")("SPPTP") = SSPTotal1

                                                SSPRTotal1 = CType(CompCompTableRow("7")("SPPRecTP"), Decimal)
                                                SSPRTotal1 = SSPRTotal1 + CType(dr("SPPRecTP"), Decimal)
                                                CompCompTableRow("7")("SPPRecTP") = SSPRTotal1

                                                SAPTotal1 = CType(CompCompTableRow("7")("SAPTP"), Decimal)
                                                SAPTotal1 = SAPTotal1 + CType(dr("SAPTP"), Decimal)
                                                CompCompTableRow("7")("SAPTP") = SAPTotal1

                                                SAPRTotal1 = CType(CompCompTableRow("7")("SAPRecTP"), Decimal)
                                                SAPRTotal1 = SAPRTotal1 + CType(dr("SAPRecTP"), Decimal)
                                                CompCompTableRow("7")("SAPRecTP") = SAPRTotal1

                                                ASPPTotal1 = CType(CompCompTableRow("7")("ASPPTP"), Decimal)
                                                ASPPTotal1 = ASPPTotal1 + CType(dr("ASPPTP"), Decimal)
                                                CompCompTableRow("7")("ASPPTP") = ASPPTotal1

                                                ASPPRTotal1 = CType(CompCompTableRow("7")("ASPPRecTP"), Decimal)
                                                ASPPRTotal1 = ASPPRTotal1 + CType(dr("ASPPRecTP"), Decimal)
                                                CompCompTableRow("7")("ASPPRecTP") = ASPPRTotal1

                                            Else
                                                CompCompTable.Add("7", dr)
                                            End If
                                        ' Periods 29 to 32 go to month "8".
                                        Case 29, 30, 31, 32
                                            If CompCompTable.ContainsKey("8") Then

                                                SMPTotal1 = CType(CompCompTableRow("8")("SMPTP"), Decimal)
                                                SMPTotal1 = SMPTotal1 + CType(dr("SMPTP"), Decimal)
                                                CompCompTableRow("8")("SMPTP") = SMPTotal1

                                                SMPRTotal1 = CType(CompCompTableRow("8")("SMPRecTP"), Decimal)
                                                SMPRTotal1 = SMPRTotal1 + CType(dr("SMPRecTP"), Decimal)
                                                CompCompTableRow("8")("SMPRecTP") = SMPRTotal1

                                                SSPTotal1 = CType(CompCompTableRow("8")("SPPTP"), Decimal)
                                                SSPTotal1 = SSPTotal1 + CType(dr("SPPTP"), Decimal)
                                                CompCompTableRow("8")("SPPTP") = SSPTotal1

                                                SSPRTotal1 = CType(CompCompTableRow("8")("SPPRecTP"), Decimal)
                                                SSPRTotal1 = SSPRTotal1 + CType(dr("SPPRecTP"), Decimal)
                                                CompCompTableRow("8")("SPPRecTP") = SSPRTotal1

                                                SAPTotal1 = CType(CompCompTableRow("8")("SAPTP"), Decimal)
                                                SAPTotal1 = SAPTotal1 + CType(dr("SAPTP"), Decimal)
                                                CompCompTableRow("8")("SAPTP") = SAPTotal1

                                                SAPRTotal1 = CType(CompCompTableRow("8")("SAPRecTP"), Decimal)
                                                SAPRTotal1 = SAPRTotal1 + CType(dr("SAPRecTP"), Decimal)
                                                CompCompTableRow("8")("SAPRecTP") = SAPRTotal1

                                                ASPPTotal1 = CType(CompCompTableRow("8")("ASPPTP"), Decimal)
                                                ASPPTotal1 = ASPPTotal1 + CType(dr("ASPPTP"), Decimal)
                                                CompCompTableRow("8")("ASPPTP") = ASPPTotal1

                                                ASPPRTotal1 = CType(CompCompTableRow("8")("ASPPRecTP"), Decimal)
                                                ASPPRTotal1 = ASPPRTotal1 + CType(dr("ASPPRecTP"), Decimal)
                                                CompCompTableRow("8")("ASPPRecTP") = ASPPRTotal1

                                            Else
                                                CompCompTable.Add("8", dr)
                                            End If
                                        ' Periods 33 to 36 go to month "9".
                                        Case 33, 34, 35, 36
                                            If CompCompTable.ContainsKey("9") Then

                                                SMPTotal1 = CType(CompCompTableRow("9")("SMPTP"), Decimal)
                                                SMPTotal1 = SMPTotal1 + CType(dr("SMPTP"), Decimal)
                                                CompCompTableRow("9")("SMPTP") = SMPTotal1

                                                SMPRTotal1 = CType(CompCompTableRow("9")("SMPRecTP"), Decimal)
                                                SMPRTotal1 = SMPRTotal1 + CType(dr("SMPRecTP"), Decimal)
                                                CompCompTableRow("9")("SMPRecTP") = SMPRTotal1

                                                SSPTotal1 = CType(CompCompTableRow("9")("SPPTP"), Decimal)
                                                SSPTotal1 = SSPTotal1 + CType(dr("SPPTP"), Decimal)
                                                CompCompTableRow("9")("SPPTP") = SSPTotal1

                                                SSPRTotal1 = CType(CompCompTableRow("9")("SPPRecTP"), Decimal)
                                                SSPRTotal1 = SSPRTotal1 + CType(dr("SPPRecTP"), Decimal)
                                                CompCompTableRow("9")("SPPRecTP") = SSPRTotal1

                                                SAPTotal1 = CType(CompCompTableRow("9")("SAPTP"), Decimal)
                                                SAPTotal1 = SAPTotal1 + CType(dr("SAPTP"), Decimal)
                                                CompCompTableRow("9")("SAPTP") = SAPTotal1

                                                SAPRTotal1 = CType(CompCompTableRow("9")("SAPRecTP"), Decimal)
                                                SAPRTotal1 = SAPRTotal1 + CType(dr("SAPRecTP"), Decimal)
                                                CompCompTableRow("9")("SAPRecTP") = SAPRTotal1

                                                ASPPTotal1 = CType(CompCompTableRow("9")("ASPPTP"), Decimal)
                                                ASPPTotal1 = ASPPTotal1 + CType(dr("ASPPTP"), Decimal)
                                                CompCompTableRow("9")("ASPPTP") = ASPPTotal1

                                                ASPPRTotal1 = CType(CompCompTableRow("9")("ASPPRecTP"), Decimal)
                                                ASPPRTotal1 = ASPPRTotal1 + CType(dr("ASPPRecTP"), Decimal)
                                                CompCompTableRow("9")("ASPPRecTP") = ASPPRTotal1

                                            Else
                                                CompCompTable.Add("9", dr)
                                            End If
                                        ' Periods 37 to 40 go to month "10".
                                        Case 37, 38, 39, 40
                                            If CompCompTable.ContainsKey("10") Then

                                                SMPTotal1 = CType(CompCompTableRow("10")("SMPTP"), Decimal)
                                                SMPTotal1 = SMPTotal1 + CType(dr("SMPTP"), Decimal)
                                                CompCompTableRow("10")("SMPTP") = SMPTotal1

                                                SMPRTotal1 = CType(CompCompTableRow("10")("SMPRecTP"), Decimal)
                                                SMPRTotal1 = SMPRTotal1 + CType(dr("SMPRecTP"), Decimal)
                                                CompCompTableRow("10")("SMPRecTP") = SMPRTotal1

                                                SSPTotal1 = CType(CompCompTableRow("10")("SPPTP"), Decimal)
                                                SSPTotal1 = SSPTotal1 + CType(dr("SPPTP"), Decimal)
                                                CompCompTableRow("10")("SPPTP") = SSPTotal1

                                                SSPRTotal1 = CType(CompCompTableRow("10")("SPPRecTP"), Decimal)
                                                SSPRTotal1 = SSPRTotal1 + CType(dr("SPPRecTP"), Decimal)
                                                CompCompTableRow("10")("SPPRecTP") = SSPRTotal1

                                                SAPTotal1 = CType(CompCompTableRow("10")("SAPTP"), Decimal)
                                                SAPTotal1 = SAPTotal1 + CType(dr("SAPTP"), Decimal)
                                                CompCompTableRow("10")("SAPTP") = SAPTotal1

                                                SAPRTotal1 = CType(CompCompTableRow("10")("SAPRecTP"), Decimal)
                                                SAPRTotal1 = SAPRTotal1 + CType(dr("SAPRecTP"), Decimal)
                                                CompCompTableRow("10")("SAPRecTP") = SAPRTotal1

                                                ASPPTotal1 = CType(CompCompTableRow("10")("ASPPTP"), Decimal)
                                                ASPPTotal1 = ASPPTotal1 + CType(dr("ASPPTP"), Decimal)
                                                CompCompTableRow("10")("ASPPTP") = ASPPTotal1

                                                ASPPRTotal1 = CType(CompCompTableRow("10")("ASPPRecTP"), Decimal)
                                                ASPPRTotal1 = ASPPRTotal1 + CType(dr("ASPPRecTP"), Decimal)
                                                CompCompTableRow("10")("ASPPRecTP") = ASPPRTotal1

                                            Else
                                                CompCompTable.Add("10", dr)
                                            End If
                                        ' Periods 41 to 44 go to month "11".
                                        Case 41, 42, 43, 44
                                            If CompCompTable.ContainsKey("11") Then

                                                SMPTotal1 = CType(CompCompTableRow("11")("SMPTP"), Decimal)
                                                SMPTotal1 = SMPTotal1 + CType(dr("SMPTP"), Decimal)
                                                CompCompTableRow("11")("SMPTP") = SMPTotal1

                                                SMPRTotal1 = CType(CompCompTableRow("11")("SMPRecTP"), Decimal)
                                                SMPRTotal1 = SMPRTotal1 + CType(dr("SMPRecTP"), Decimal)
                                                CompCompTableRow("11")("SMPRecTP") = SMPRTotal1

                                                SSPTotal1 = CType(CompCompTableRow("11")("SPPTP"), Decimal)
                                                SSPTotal1 = SSPTotal1 + CType(dr("SPPTP"), Decimal)
                                                CompCompTableRow("11")("SPPTP") = SSPTotal1

                                                SSPRTotal1 = CType(CompCompTableRow("11")("SPPRecTP"), Decimal)
                                                SSPRTotal1 = SSPRTotal1 + CType(dr("SPPRecTP"), Decimal)
                                                CompCompTableRow("11")("SPPRecTP") = SSPRTotal1

                                                SAPTotal1 = CType(CompCompTableRow("11")("SAPTP"), Decimal)
                                                SAPTotal1 = SAPTotal1 + CType(dr("SAPTP"), Decimal)
                                                CompCompTableRow("11")("SAPTP") = SAPTotal1

                                                SAPRTotal1 = CType(CompCompTableRow("11")("SAPRecTP"), Decimal)
                                                SAPRTotal1 = SAPRTotal1 + CType(dr("SAPRecTP"), Decimal)
                                                CompCompTableRow("11")("SAPRecTP") = SAPRTotal1

                                                ASPPTotal1 = CType(CompCompTableRow("11")("ASPPTP"), Decimal)
                                                ASPPTotal1 = ASPPTotal1 + CType(dr("ASPPTP"), Decimal)
                                                CompCompTableRow("11")("ASPPTP") = ASPPTotal1

                                                ASPPRTotal1 = CType(CompCompTableRow("11")("ASPPRecTP"), Decimal)
                                                ASPPRTotal1 = ASPPRTotal1 + CType(dr("ASPPRecTP"), Decimal)
                                                CompCompTableRow("11")("ASPPRecTP") = ASPPRTotal1

                                            Else
                                                CompCompTable.Add("11", dr)
                                            End If
                                        ' Catches every period not listed above, into month "12".
                                        ' That includes 45 and upward, such as 52 or 53, and also
                                        ' 0 or a negative number. Month 12 can therefore gather
                                        ' more than four periods: 45 to 52 is eight, and a period
                                        ' 53 makes nine.
                                        Case Else
                                            If CompCompTable.ContainsKey("12") Then

                                                SMPTotal1 = CType(CompCompTableRow("12")("SMPTP"), Decimal)
                                                SMPTotal1 = SMPTotal1 + CType(dr("SMPTP"), Decimal)
                                                CompCompTableRow("12")("SMPTP") = SMPTotal1

                                                SMPRTotal1 = CType(CompCompTableRow("12")("SMPRecTP"), Decimal)
                                                SMPRTotal1 = SMPRTotal1 + CType(dr("SMPRecTP"), Decimal)
                                                CompCompTableRow("12")("SMPRecTP") = SMPRTotal1

                                                SSPTotal1 = CType(CompCompTableRow("12")("SPPTP"), Decimal)
                                                SSPTotal1 = SSPTotal1 + CType(dr("SPPTP"), Decimal)
                                                CompCompTableRow("12")("SPPTP") = SSPTotal1

                                                SSPRTotal1 = CType(CompCompTableRow("12")("SPPRecTP"), Decimal)
                                                SSPRTotal1 = SSPRTotal1 + CType(dr("SPPRecTP"), Decimal)
                                                CompCompTableRow("12")("SPPRecTP") = SSPRTotal1

                                                SAPTotal1 = CType(CompCompTableRow("12")("SAPTP"), Decimal)
                                                SAPTotal1 = SAPTotal1 + CType(dr("SAPTP"), Decimal)
                                                CompCompTableRow("12")("SAPTP") = SAPTotal1

                                                SAPRTotal1 = CType(CompCompTableRow("12")("SAPRecTP"), Decimal)
                                                SAPRTotal1 = SAPRTotal1 + CType(dr("SAPRecTP"), Decimal)
                                                CompCompTableRow("12")("SAPRecTP") = SAPRTotal1

                                                ASPPTotal1 = CType(CompCompTableRow("12")("ASPPTP"), Decimal)
                                                ASPPTotal1 = ASPPTotal1 + CType(dr("ASPPTP"), Decimal)
                                                CompCompTableRow("12")("ASPPTP") = ASPPTotal1

                                                ASPPRTotal1 = CType(CompCompTableRow("12")("ASPPRecTP"), Decimal)
                                                ASPPRTotal1 = ASPPRTotal1 + CType(dr("ASPPRecTP"), Decimal)
                                                CompCompTableRow("12")("ASPPRecTP") = ASPPRTotal1

                                            Else
                                                CompCompTable.Add("12", dr)
                                            End If
                                    End Select
                                End If
                            Catch ex As Exception
                                ' The row is logged and status drops to False, and the loop goes
                                ' on with the next row. Any totals already added for this row stay
                                ' in the bucket.
                                ExceptionLogger.LogException(ex)
                                status = False
                            End Try

                        Next
                    End If
                End With

                ' A fresh local table is built on each call, so no earlier run's rows or columns
                ' carry over.
                OutputDT = New DataTable
                With OutputDT
                    'Columns
                    .Columns.Add("SSPTotal1", GetType(Decimal))
                    ' Months 1 to 12 each get a group of four columns in the order SSPTotal,
                    ' SSPReclaimed, SMPTotal, SMPReclaimed, 48 columns in all. The row built below
                    ' fills the first two of each group with 0 and the last two with that month's
                    ' SMP sums.
                    .Columns.Add("SSPReclaimed1", GetType(Decimal))
                    .Columns.Add("SMPTotal1", GetType(Decimal))
                    .Columns.Add("SMPReclaimed1", GetType(Decimal))

                    .Columns.Add("SSPTotal2", GetType(Decimal))
                    .Columns.Add("SSPReclaimed2", GetType(Decimal))
                    .Columns.Add("SMPTotal2", GetType(Decimal))
                    .Columns.Add("SMPReclaimed2", GetType(Decimal))

                    .Columns.Add("SSPTotal3", GetType(Decimal))
                    .Columns.Add("SSPReclaimed3", GetType(Decimal))
                    .Columns.Add("SMPTotal3", GetType(Decimal))
                    .Columns.Add("SMPReclaimed3", GetType(Decimal))

                    .Columns.Add("SSPTotal4", GetType(Decimal))
                    .Columns.Add("SSPReclaimed4", GetType(Decimal))
                    .Columns.Add("SMPTotal4", GetType(Decimal))
                    .Columns.Add("SMPReclaimed4", GetType(Decimal))

                    .Columns.Add("SSPTotal5", GetType(Decimal))
                    .Columns.Add("SSPReclaimed5", GetType(Decimal))
                    .Columns.Add("SMPTotal5", GetType(Decimal))
                    .Columns.Add("SMPReclaimed5", GetType(Decimal))

                    .Columns.Add("SSPTotal6", GetType(Decimal))
                    .Columns.Add("SSPReclaimed6", GetType(Decimal))
                    .Columns.Add("SMPTotal6", GetType(Decimal))
                    .Columns.Add("SMPReclaimed6", GetType(Decimal))

                    .Columns.Add("SSPTotal7", GetType(Decimal))
                    .Columns.Add("SSPReclaimed7", GetType(Decimal))
                    .Columns.Add("SMPTotal7", GetType(Decimal))
                    .Columns.Add("SMPReclaimed7", GetType(Decimal))

                    .Columns.Add("SSPTotal8", GetType(Decimal))
                    .Columns.Add("SSPReclaimed8", GetType(Decimal))
                    .Columns.Add("SMPTotal8", GetType(Decimal))
                    .Columns.Add("SMPReclaimed8", GetType(Decimal))

                    .Columns.Add("SSPTotal9", GetType(Decimal))
                    .Columns.Add("SSPReclaimed9", GetType(Decimal))
                    .Columns.Add("SMPTotal9", GetType(Decimal))
                    .Columns.Add("SMPReclaimed9", GetType(Decimal))

                    .Columns.Add("SSPTotal10", GetType(Decimal))
                    .Columns.Add("SSPReclaimed10", GetType(Decimal))
                    .Columns.Add("SMPTotal10", GetType(Decimal))
                    .Columns.Add("SMPReclaimed10", GetType(Decimal))

                    .Columns.Add("SSPTotal11", GetType(Decimal))
                    .Columns.Add("SSPReclaimed11", GetType(Decimal))
                    .Columns.Add("SMPTotal11", GetType(Decimal))
                    .Columns.Add("SMPReclaimed11", GetType(Decimal))

                    .Columns.Add("SSPTotal12", GetType(Decimal))
                    .Columns.Add("SSPReclaimed12", GetType(Decimal))
                    .Columns.Add("SMPTotal12", GetType(Decimal))
                    .Columns.Add("SMPReclaimed12", GetType(Decimal))


                    ' After the 48 grouped columns come six runs of twelve, one per month:
                    ' SAPTotal, SAPReclaimed, SPPTotal, SPPReclaimed, ASPPTotal and ASPPReclaimed.
                    ' That adds 72 columns for 120 in total. Adding, removing or reordering a
                    ' column here shifts every later value in rowArgs into the wrong column unless
                    ' rowArgs changes to match.
                    .Columns.Add("SAPTotal1", GetType(Decimal))
                    .Columns.Add("SAPTotal2", GetType(Decimal))
                    .Columns.Add("SAPTotal3", GetType(Decimal))
                    .Columns.Add("SAPTotal4", GetType(Decimal))
                    .Columns.Add("SAPTotal5", GetType(Decimal))
                    .Columns.Add("SAPTotal6", GetType(Decimal))
                    .Columns.Add("SAPTotal7", GetType(Decimal))
                    .Columns.Add("SAPTotal8", GetType(Decimal))
                    .Columns.Add("SAPTotal9", GetType(Decimal))
                    .Columns.Add("SAPTotal10", GetType(Decimal))
                    .Columns.Add("SAPTotal11", GetType(Decimal))
                    .Columns.Add("SAPTotal12", GetType(Decimal))

                    .Columns.Add("SAPReclaimed1", GetType(Decimal))
                    .Columns.Add("SAPReclaimed2", GetType(Decimal))
                    .Columns.Add("SAPReclaimed3", GetType(Decimal))
                    .Columns.Add("SAPReclaimed4", GetType(Decimal))
                    .Columns.Add("SAPReclaimed5", GetType(Decimal))
                    .Columns.Add("SAPReclaimed6", GetType(Decimal))
                    .Columns.Add("SAPReclaimed7", GetType(Decimal))
                    .Columns.Add("SAPReclaimed8", GetType(Decimal))
                    .Columns.Add("SAPReclaimed9", GetType(Decimal))
                    .Columns.Add("SAPReclaimed10", GetType(Decimal))
                    .Columns.Add("SAPReclaimed11", GetType(Decimal))
                    .Columns.Add("SAPReclaimed12", GetType(Decimal))

                    ' These twelve and the SPPReclaimed run below are filled from SSPTotalArr and
                    ' SSPRTotalArr, which hold the summed SPPTP and SPPRecTP values.
                    .Columns.Add("SPPTotal1", GetType(Decimal))
                    .Columns.Add("SPPTotal2", GetType(Decimal))
                    .Columns.Add("SPPTotal3", GetType(Decimal))
                    .Columns.Add("SPPTotal4", GetType(Decimal))
                    .Columns.Add("SPPTotal5", GetType(Decimal))
                    .Columns.Add("SPPTotal6", GetType(Decimal))
                    .Columns.Add("SPPTotal7", GetType(Decimal))
                    .Columns.Add("SPPTotal8", GetType(Decimal))
                    .Columns.Add("SPPTotal9", GetType(Decimal))
                    .Columns.Add("SPPTotal10", GetType(Decimal))
                    .Columns.Add("SPPTotal11", GetType(Decimal))
                    .Columns.Add("SPPTotal12", GetType(Decimal))

                    .Columns.Add("SPPReclaimed1", GetType(Decimal))
                    .Columns.Add("SPPReclaimed2", GetType(Decimal))
                    .Columns.Add("SPPReclaimed3", GetType(Decimal))
                    .Columns.Add("SPPReclaimed4", GetType(Decimal))
                    .Columns.Add("SPPReclaimed5", GetType(Decimal))
                    .Columns.Add("SPPReclaimed6", GetType(Decimal))
                    .Columns.Add("SPPReclaimed7", GetType(Decimal))
                    .Columns.Add("SPPReclaimed8", GetType(Decimal))
                    .Columns.Add("SPPReclaimed9", GetType(Decimal))
                    .Columns.Add("SPPReclaimed10", GetType(Decimal))
                    .Columns.Add("SPPReclaimed11", GetType(Decimal))
                    .Columns.Add("SPPReclaimed12", GetType(Decimal))

                    .Columns.Add("ASPPTotal1", GetType(Decimal))
                    .Columns.Add("ASPPTotal2", GetType(Decimal))
                    .Columns.Add("ASPPTotal3", GetType(Decimal))
                    .Columns.Add("ASPPTotal4", GetType(Decimal))
                    .Columns.Add("ASPPTotal5", GetType(Decimal))
                    .Columns.Add("ASPPTotal6", GetType(Decimal))
                    .Columns.Add("ASPPTotal7", GetType(Decimal))
                    .Columns.Add("ASPPTotal8", GetType(Decimal))
                    .Columns.Add("ASPPTotal9", GetType(Decimal))
                    .Columns.Add("ASPPTotal10", GetType(Decimal))
                    .Columns.Add("ASPPTotal11", GetType(Decimal))
                    .Columns.Add("ASPPTotal12", GetType(Decimal))

                    .Columns.Add("ASPPReclaimed1", GetType(Decimal))
                    .Columns.Add("ASPPReclaimed2", GetType(Decimal))
                    .Columns.Add("ASPPReclaimed3", GetType(Decimal))
                    .Columns.Add("ASPPReclaimed4", GetType(Decimal))
                    .Columns.Add("ASPPReclaimed5", GetType(Decimal))
                    .Columns.Add("ASPPReclaimed6", GetType(Decimal))
                    .Columns.Add("ASPPReclaimed7", GetType(Decimal))
                    .Columns.Add("ASPPReclaimed8", GetType(Decimal))
                    .Columns.Add("ASPPReclaimed9", GetType(Decimal))
                    .Columns.Add("ASPPReclaimed10", GetType(Decimal))
                    .Columns.Add("ASPPReclaimed11", GetType(Decimal))
                    .Columns.Add("ASPPReclaimed12", GetType(Decimal))

                    ' 0 To 12 is inclusive, so each list gets 13 zeros at indexes 0 to 12, and a
                    ' month number can be used directly as its index. Index 0 is never placed in
                    ' the output row. A month with no bucket keeps its 0.
                    For i = 0 To 12
                        SMPTotalArr.Add(0)
                        SMPRTotalArr.Add(0)
                        SSPTotalArr.Add(0)
                        SSPRTotalArr.Add(0)
                        SAPTotalArr.Add(0)
                        SAPRTotalArr.Add(0)
                        ASPPTotalArr.Add(0)
                        ASPPRTotalArr.Add(0)

                    Next

                    ' Copies each bucket's eight final values to the list slot numbered by its
                    ' key, for example key "12" to index 12. The first assignment converts the key
                    ' explicitly, and the rest pass the string and rely on Visual Basic's implicit
                    ' conversion to the Integer index. A key outside 0 to 12 throws here. This
                    ' is outside the per-row Try, so the outer catch logs it, status becomes
                    ' False, and nothing is written.
                    For Each amntEntry In CompCompTable
                        SMPTotalArr(CType(amntEntry.Key, Integer)) = CType(amntEntry.Value, DataRow)("SMPTP")
                        SMPRTotalArr(amntEntry.Key.ToString) = CType(amntEntry.Value, DataRow)("SMPRecTP")
                        SSPTotalArr(amntEntry.Key.ToString) = CType(amntEntry.Value, DataRow)("SPPTP")
                        SSPRTotalArr(amntEntry.Key.ToString) = CType(amntEntry.Value, DataRow)("SPPRecTP")

                        SAPTotalArr(amntEntry.Key.ToString) = CType(amntEntry.Value, DataRow)("SAPTP")
                        SAPRTotalArr(amntEntry.Key.ToString) = CType(amntEntry.Value, DataRow)("SAPRecTP")
                        ASPPTotalArr(amntEntry.Key.ToString) = CType(amntEntry.Value, DataRow)("ASPPTP")
                        ASPPRTotalArr(amntEntry.Key.ToString) = CType(amntEntry.Value, DataRow)("ASPPRecTP")

                    Next

                    ' OutputDT was only just created, so this leaves the table holding exactly the
                    ' one row loaded next.
                    .Rows.Clear()

                    Try
                        ' Values line up with the columns by position. Each month first
                        ' contributes 0, 0, its SMP sum and its SMP reclaimed sum, so every
                        ' SSPTotal and SSPReclaimed column is 0. Then come the six twelve-value
                        ' runs. Example: month 7's group starts at 0-based position 24, so
                        ' SMPTotalArr(7) is the 27th value and lands in SMPTotal7. The Integer
                        ' zeros are stored into the Decimal columns.
                        rowArgs = {0, 0, SMPTotalArr(1), SMPRTotalArr(1),
                                       0, 0, SMPTotalArr(2), SMPRTotalArr(2),
                                       0, 0, SMPTotalArr(3), SMPRTotalArr(3),
                                       0, 0, SMPTotalArr(4), SMPRTotalArr(4),
                                       0, 0, SMPTotalArr(5), SMPRTotalArr(5),
                                       0, 0, SMPTotalArr(6), SMPRTotalArr(6),
                                       0, 0, SMPTotalArr(7), SMPRTotalArr(7),
                                       0, 0, SMPTotalArr(8), SMPRTotalArr(8),
                                       0, 0, SMPTotalArr(9), SMPRTotalArr(9),
                                       0, 0, SMPTotalArr(10), SMPRTotalArr(10),
                                       0, 0, SMPTotalArr(11), SMPRTotalArr(11),
                                       0, 0, SMPTotalArr(12), SMPRTotalArr(12),
                                       SAPTotalArr(1), SAPTotalArr(2), SAPTotalArr(3), SAPTotalArr(4), SAPTotalArr(5), SAPTotalArr(6), SAPTotalArr(7), SAPTotalArr(8), SAPTotalArr(9), SAPTotalArr(10), SAPTotalArr(11), SAPTotalArr(12),
                                       SAPRTotalArr(1), SAPRTotalArr(2), SAPRTotalArr(3), SAPRTotalArr(4), SAPRTotalArr(5), SAPRTotalArr(6), SAPRTotalArr(7), SAPRTotalArr(8), SAPRTotalArr(9), SAPRTotalArr(10), SAPRTotalArr(11), SAPRTotalArr(12),
                                       SSPTotalArr(1), SSPTotalArr(2), SSPTotalArr(3), SSPTotalArr(4), SSPTotalArr(5), SSPTotalArr(6), SSPTotalArr(7), SSPTotalArr(8), SSPTotalArr(9), SSPTotalArr(10), SSPTotalArr(11), SSPTotalArr(12),
                                       SSPRTotalArr(1), SSPRTotalArr(2), SSPRTotalArr(3), SSPRTotalArr(4), SSPRTotalArr(5), SSPRTotalArr(6), SSPRTotalArr(7), SSPRTotalArr(8), SSPRTotalArr(9), SSPRTotalArr(10), SSPRTotalArr(11), SSPRTotalArr(12),
                                       ASPPTotalArr(1), ASPPTotalArr(2), ASPPTotalArr(3), ASPPTotalArr(4), ASPPTotalArr(5), ASPPTotalArr(6), ASPPTotalArr(7), ASPPTotalArr(8), ASPPTotalArr(9), ASPPTotalArr(10), ASPPTotalArr(11), ASPPTotalArr(12),
                                       ASPPRTotalArr(1), ASPPRTotalArr(2), ASPPRTotalArr(3), ASPPRTotalArr(4), ASPPRTotalArr(5), ASPPRTotalArr(6), ASPPRTotalArr(7), ASPPRTotalArr(8), ASPPRTotalArr(9), ASPPRTotalArr(10), ASPPRTotalArr(11), ASPPRTotalArr(12)}
                        ' OutputDT has no primary key, so LoadDataRow finds no row to update and
                        ' adds a new one. Passing True accepts the change, so the row is
                        ' Unchanged. If this fails, it is logged and status becomes False, but the
                        ' write below still runs over an empty table, so ProcessData is never
                        ' called.
                        .LoadDataRow(rowArgs, True)
                    Catch ex As Exception
                        ExceptionLogger.LogException(ex)
                        status = False
                    End Try
                End With

                ' idi refers to the DAL service's own InputData object, so every setting made
                ' through it stays on m_DALService.
                Dim idi = m_DALService.InputData
                With idi
                    .DataTable = New DataTable
                    ' The DAL is given a copy holding the same single summary row, not OutputDT
                    ' itself.
                    .DataTable = OutputDT.Copy
                    ' The requirement and the company are set once, before the loop, so they are
                    ' already in place on every ProcessData call.
                    .DataRequirement = "WRITECOMPFIGS"
                    .Company = m_Company
                    ' Runs once for the single summary row, or not at all if loading the row
                    ' failed. Each row is made CurrentRow before ProcessData is called, so that
                    ' order must be kept.
                    For Each dr In .DataTable.Rows
                        Try
                            m_DALService.CurrentRow = dr
                            ' A failure here is logged and turns status to False, and the loop
                            ' moves on to the next row if there is one.
                            m_DALService.ProcessData()
                        Catch ex As Exception
                            ExceptionLogger.LogException(ex)
                            status = False
                        End Try
                    Next
                End With
                ' Clears only the local reference. m_DALService.InputData keeps its table,
                ' requirement and company.
                idi = Nothing
            End If
        Catch ex As Exception
            ' The outer catch covers GetPMEntities, the table copy, building the output and the
            ' copy into the ArrayLists. Anything thrown there ends the method before any write is
            ' attempted.
            ExceptionLogger.LogException(ex)
            status = False
        End Try

        ' True only if GetPMEntities succeeded and no exception was caught at any step. False does
        ' not mean nothing was written, because a failing source row still lets the remaining rows
        ' be summed and the summary row sent.
        Return status
    End Function


#End Region

End Class
