Imports Brarozo.App.Conversion.Common
Imports Brarozo.App.Conversion.ExceptionHandler

''' <summary>
''' Shows each company's stage results in a grid the user cannot edit, and warns when the error
''' log has content. On load it fetches the status table from the business layer, builds a table
''' style mapped to the name "convStatus", and binds a reformatted copy of the table through a
''' read-only DataView. The OK button tears down the business object, the data and the grid,
''' then closes the form.
''' </summary>
Public Class ConversionStatus

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

#Region " Private Members "
    Private m_ConversionBusiness As Business.UISupport
    Private m_ConversionStatus As DataTable
    Private m_GridTableStyle As New DataGridTableStyle
    ''' <summary>
    ''' This is a fixed location under the application folder; both the size check and the
    ''' warning text use it.
    ''' </summary>
    Private ReadOnly m_ErrorLogPath As String = Utilities.GetAppPath() + "\conversion_errors.xml"

#End Region

#Region " Privates procedures "
    'Dispose here performs the clean up of the form as we are overriding dispose for our own porposes
    Private Overloads Sub CleanUp()
        ' Each reference is set to Nothing after it is released, so a second call skips the
        ' releases and only closes again.
        If Not m_ConversionBusiness Is Nothing Then
            m_ConversionBusiness.CleanUp()
            m_ConversionBusiness = Nothing
        End If
        If Not m_ConversionStatus Is Nothing Then
            m_ConversionStatus.Clear()
            m_ConversionStatus.Dispose()
            m_ConversionStatus = Nothing
        End If
        If Not ConversionStatusGrid Is Nothing Then
            ConversionStatusGrid.Dispose()
            ConversionStatusGrid = Nothing
        End If
        Me.Close()
        Dispose(True)
    End Sub

    Private Sub DisableGridRequirements()
        Try
            With m_GridTableStyle
                ' Must equal the table name set in BindDataToGrid, or the grid ignores this
                ' style and shows default columns.
                .MappingName = "convStatus"
                .AlternatingBackColor = Color.WhiteSmoke
                .BackColor = Color.White
                .ForeColor = Color.Black
                .GridLineColor = Color.Black
                .GridLineStyle = DataGridLineStyle.Solid
                .HeaderBackColor = Color.LightGray
                .HeaderFont = New Font("Courier", 10, FontStyle.Bold)
                .HeaderForeColor = Color.Black
                .LinkColor = Color.Red
                .SelectionBackColor = Color.Red
                .SelectionForeColor = Color.White
                .RowHeadersVisible = False
            End With

            Dim grdTxtBoxColumnID As New DataGridTextBoxColumn
            Dim grdTxtBoxColumnCompany As New DataGridTextBoxColumn
            Dim grdTxtBoxColumnStage As New DataGridTextBoxColumn
            Dim grdTxtBoxColumnDetails As New DataGridTextBoxColumn

            With grdTxtBoxColumnID
                .MappingName = "ID"
                ' Zero width keeps the ID column bound but out of sight.
                .Width = 0
            End With

            With grdTxtBoxColumnCompany
                .MappingName = "CompanyName"
                .HeaderText = "Earnie Company"
                .Width = 140
                .TextBox.WordWrap = True
                .TextBox.Multiline = True
                .Alignment() = HorizontalAlignment.Left
                ' A disabled text box on a read-only column stops the cell editor from
                ' accepting input.
                .TextBox.Enabled = False
                .ReadOnly = True
            End With

            With grdTxtBoxColumnStage
                .MappingName = "Status"
                .HeaderText = "Conversion Stage Description"
                .Width = 360
                .TextBox.WordWrap = True
                .TextBox.Multiline = True
                .Alignment() = HorizontalAlignment.Left
                .NullText = ""
                .TextBox.Enabled = False
                .ReadOnly = True
            End With

            With grdTxtBoxColumnDetails
                .MappingName = "Details"
                .HeaderText = "Conversion Stage Success"
                .Width = 188
                .Alignment() = HorizontalAlignment.Left
                .NullText = ""
                .TextBox.Enabled = False
                .ReadOnly = True
            End With

            ' Columns appear in the order they are added, so ID, added last, sits after
            ' Details at the far right.
            With m_GridTableStyle.GridColumnStyles
                .Add(grdTxtBoxColumnCompany)
                .Add(grdTxtBoxColumnStage)
                .Add(grdTxtBoxColumnDetails)
                .Add(grdTxtBoxColumnID)
            End With

            ConversionStatusGrid.TableStyles.Add(m_GridTableStyle)
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Leaves the grid unbound when the status table is Nothing or has no rows.
    ''' </summary>
    Private Sub BindDataToGrid()
        If Not m_ConversionStatus Is Nothing Then
            Try
                If m_ConversionStatus.Rows.Count > 0 Then
                    With ConversionStatusGrid
                        Dim dtsConversion As New DataSet("convStatus")

                        'All of the work to display data appropriately to the user
                        Dim strLine As String

                        m_ConversionStatus.TableName = "convStatus"
                        ' The table, renamed so it matches the style's MappingName, is merged
                        ' into a new DataSet whose first table is reformatted and bound.
                        dtsConversion.Merge(m_ConversionStatus)

                        With dtsConversion.Tables(0)
                            Dim l As Integer

                            For l = 0 To .Rows.Count - 1
                                ' Details must hold a value CBool can read, and it becomes
                                ' text: True shows as "Successful", False as "Failed". A value
                                ' CBool cannot convert throws, is logged below, and leaves the
                                ' grid unbound.
                                If CBool(.Rows(l).Item("Details")) Then
                                    .Rows(l).Item("Details") = "Successful"
                                Else
                                    .Rows(l).Item("Details") = "Failed"
                                End If
                                strLine = .Rows(l).Item("Status").ToString
                                'Strip out the simple/complex from the statusses in order to fit the
                                'grid and still show meaningfull data
                                If strLine.EndsWith("Simple Types") Then
                                    ' "Simple Types" is 12 characters, so cutting 13 also
                                    ' drops the space before it: "Tax Codes Simple Types" (22
                                    ' characters) becomes "Tax Codes".
                                    strLine = Mid(strLine, 1, strLine.Length - 13)
                                    .Rows(l).Item("Status") = strLine
                                End If
                                If strLine.EndsWith("Complex Types") Then
                                    ' Applies the same trim to the 13-character "Complex
                                    ' Types" plus its space; this test sees strLine after any
                                    ' earlier trim.
                                    strLine = Mid(strLine, 1, strLine.Length - 14)
                                    .Rows(l).Item("Status") = strLine
                                End If
                            Next
                        End With

                        'Call the Dataview in order to pass the datasource in to the grid.
                        'This is done because we do not want the ability for the user to make changes
                        'to the table as it is an irony of the .Net Framework
                        Dim dvwConversion As New DataView(dtsConversion.Tables(0))
                        ' With all three flags off, the grid can neither edit, add nor delete
                        ' rows.
                        dvwConversion.AllowDelete = False
                        dvwConversion.AllowEdit = False
                        dvwConversion.AllowNew = False

                        'Add the datasource into the datagrid and speify how it is going to be bound
                        'Here we bind the default DataMember of all datatable views
                        .DataSource = dvwConversion
                        ' An empty DataMember binds the view itself rather than a child table.
                        .SetDataBinding(dvwConversion, "")
                    End With
                End If
            Catch ex As Exception
                ExceptionLogger.LogException(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns what Utilities.FileSize reports for the error log; if that call throws, the
    ''' error is logged and 0 is returned, which suppresses the warning.
    ''' </summary>
    Private Function CheckErrorLogSize() As Long
        Dim logSize As Long = 0

        Try
            logSize = Utilities.FileSize(m_ErrorLogPath)
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
        End Try

        Return logSize

    End Function

#End Region

#Region " Click Handlers "
    Private Sub Proceed_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Proceed.Click
        ' OK ends the form through CleanUp rather than a plain Close.
        CleanUp()
    End Sub
#End Region

#Region " Window Handlers "
    Private Sub ConversionStatus_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        m_ConversionBusiness = New Business.UISupport()
        ' These calls sit outside the Try, so a failure while fetching the status escapes the
        ' load handler.
        m_ConversionStatus = m_ConversionBusiness.GetConversionStatus()
        Try
            ' The style is built before binding so the mapped columns apply when the data
            ' arrives; any error is logged and the form still opens.
            DisableGridRequirements()
            BindDataToGrid()
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
        End Try

        ' Any non-zero size counts as errors having occurred, and the message tells the user
        ' which log file to send.
        If CheckErrorLogSize() > 0 Then
            MessageBox.Show("Errors have occurred during the conversion process. " + vbCrLf + vbCrLf + _
                            "Please send company data files and " & m_ErrorLogPath & " to BRAROZO Technical Support." + vbCrLf + vbCrLf + _
                            "Please refer to Conversion Stage for conversion results.", _
                            "Earnie Conversion Errors", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    ''' <summary>
    ''' Runs every time the form gains focus, so the form is pulled to the front and re-centred
    ''' each time.
    ''' </summary>
    Private Sub ConversionStatus_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Activated
        Me.Focus()
        Me.BringToFront()
        Me.CenterToScreen()
        Application.DoEvents()
    End Sub
#End Region
End Class
