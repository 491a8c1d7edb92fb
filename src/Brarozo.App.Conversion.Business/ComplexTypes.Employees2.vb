Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Text
Imports Brarozo.App.Conversion.Common
Imports Brarozo.App.Conversion.DAL
Imports Brarozo.App.Conversion.ExceptionHandler
Partial Public Class ComplexTypes
    Implements IFlow

#Region " Write "
    ''' <summary>
    ''' Builds one target row per fetched WPR row in a local table, then sends each row to the DAL.
    ''' It returns False if the fetch, any row build or any row write failed, but one bad employee
    ''' never stops the others.
    ''' </summary>
    Private Function WriteIPPEmployees2Details() As Boolean

        Dim success As Boolean = True
        Dim EmployeeNo As Integer = 0

        Dim EndDateTmp As Date = Date.MinValue
        Dim currentRow As DataRow

        Dim strAudit As New StringBuilder

        ' The command is never executed; it only carries the connection that is opened and closed
        ' for each employee.
        Dim con As New System.Data.OleDb.OleDbCommand

        Dim PGLEndDate As Date = Date.MinValue
        Dim PGLEngaged As Integer = 0
        Dim InitialPGL As Decimal = 0
        Dim StudentLoanPlanType As Double

        Try
            ' Column order here must match the value order of the array built for each row, since
            ' LoadDataRow fills columns by position.
            Dim table2 As New DataTable
            With table2
                .Columns.Add("EmployeeNo", GetType(Integer))
                .Columns.Add("PAEJoinDate", GetType(Date))
                .Columns.Add("StudentLoanPlanType", GetType(Integer))
                .Columns.Add("ApprenticeshipEnd", GetType(Date))
                .Columns.Add("PGLEndDate", GetType(Date))
                .Columns.Add("PGLEngaged", GetType(Integer))
                .Columns.Add("InitialPGL", GetType(Decimal))

                ' Leftover criteria from an earlier request would otherwise filter the
                ' EMPLOYEEWPRVALUES fetch.
                m_DALService.InputData.CriteriaValues.Clear()

                success = GetPMEntities("EMPLOYEEWPRVALUES", Nothing)

                ' Emptied first so a second run does not re-add keys; it is then keyed by the
                ' EmpNo text.
                EmployeeWPRTable.Clear()
                If success Then
                    m_EmployeeWPRTable = m_DALService.OutputData.DataTable.Copy
                    For Each currentRow In m_EmployeeWPRTable.Rows
                        EmployeeWPRTable.Add(currentRow.Item("EmpNo").ToString, currentRow)
                    Next
                End If

                If success Then
                    m_CompTable = m_DALService.OutputData.DataTable.Copy
                    For Each CurrentRow In m_EmployeeWPRTable.Rows
                        ' The source EmpNo is mapped to the target employee number, while the loan
                        ' lookups below still use the source EmpNo.
                        EmployeeNo = GetEmployeeNo(DataUtilities.GetSafeInt(CurrentRow.Item("EmpNo")))

                        Try
                            ' Opened per employee; the Finally closes it whether the row succeeds
                            ' or throws.
                            con.Connection = OpenPMConnection()

                            'Initialize Values
                            PGLEngaged = 0
                            ' Reset per employee so loan values from the previous row never carry
                            ' over.
                            InitialPGL = 0
                            PGLEndDate = Date.MinValue
                            StudentLoanPlanType = 0


                            ' Loans are keyed "EmpNo-plan": employee 105 is looked up as "105-1"
                            ' for the student loan plan and "105-12" for the postgraduate loan.
                            If StudentLoanTable.Count > 0 Then
                                If StudentLoanTable.Contains(DataUtilities.GetSafeInt(CurrentRow.Item("EmpNo")) & "-1") Then 'Loan1

                                    StudentLoanPlanType = StudentLoanTableRow(DataUtilities.GetSafeInt(CurrentRow.Item("EmpNo")) & "-1")("StudentLoanPlanType")

                                End If

                                If StudentLoanTable.Contains(DataUtilities.GetSafeInt(CurrentRow.Item("EmpNo")) & "-12") Then 'Loan12
                                    ' Only status "A" marks the postgraduate loan as engaged (1);
                                    ' any other status leaves 0.
                                    If StudentLoanTableRow(DataUtilities.GetSafeInt(CurrentRow.Item("EmpNo")) & "-12")("Status").ToString = "A" Then
                                        PGLEngaged = 1
                                    End If
                                    If StudentLoanTableRow(DataUtilities.GetSafeInt(CurrentRow.Item("EmpNo")) & "-12")("EndDate").ToString <> "" Then
                                        ' EndDate is taken as eight digits YYYYMMDD and rebuilt as
                                        ' YYYY-MM-DD before CDate, so a shorter or differently
                                        ' laid out value throws and fails this employee.
                                        PGLEndDate = CDate(Left(StudentLoanTableRow(DataUtilities.GetSafeInt(CurrentRow.Item("EmpNo")) & "-12")("EndDate").ToString, 4) & "-" & Mid(StudentLoanTableRow(DataUtilities.GetSafeInt(CurrentRow.Item("EmpNo")) & "-12")("EndDate").ToString, 5, 2) & "-" & Right(StudentLoanTableRow(DataUtilities.GetSafeInt(CurrentRow.Item("EmpNo")) & "-12")("EndDate").ToString, 2))
                                    End If
                                    ' Relies on Option Strict Off to convert the stored
                                    ' year-to-date amount to Decimal.
                                    InitialPGL = StudentLoanTableRow(DataUtilities.GetSafeInt(CurrentRow.Item("EmpNo")) & "-12")("AmtDedYTD")
                                End If
                            End If
                            ' With no postgraduate end date, PGLEndDate stays Date.MinValue.
                            Dim newrow As Object() = {
                                DataUtilities.GetSafeInt(EmployeeNo), DataUtilities.GetSafeDateTime(CurrentRow.Item("WPRPensionJoinDate")),
                                DataUtilities.GetSafeInt(StudentLoanPlanType), DataUtilities.GetSafeDateTime(CurrentRow.Item("ApprenticeshipEndDate")), DataUtilities.GetSafeDateTime(PGLEndDate), DataUtilities.GetSafeInt(PGLEngaged), DataUtilities.GetSafeDecimal(InitialPGL)
                            }
                            ' The table has no primary key, so each call appends a new row.
                            table2.LoadDataRow(newrow, True)
                        Catch ex As Exception
                            ExceptionLogger.LogException(ex)
                            ' Marks the run as failed but moves on to the next employee.
                            success = False
                        Finally
                            closePMConnection(con.Connection)
                        End Try
                    Next
                End If

            End With

            ' If the fetch failed, table2 is empty and this loop writes nothing.
            With m_DALService.InputData
                .DataTable = New DataTable
                .DataTable = table2.Copy()
                .DataRequirement = "WRITEEMPLOYEES2"
                .Company = m_Company
                For Each currentRow In .DataTable.Rows
                    Try
                        ' CurrentRow must be set before ProcessData, which writes one row per
                        ' call.
                        m_DALService.CurrentRow = currentRow
                        m_DALService.ProcessData()
                    Catch ex As Exception
                        ExceptionLogger.LogException(ex)
                        success = False
                    End Try
                Next
            End With

        Catch ex As Exception
            ExceptionLogger.LogException(ex)
            success = False
            ' Reached only for failures outside the per-row handlers, such as the fetch or table
            ' setup.
            Return success
        End Try
        Return success

    End Function
#End Region

End Class
