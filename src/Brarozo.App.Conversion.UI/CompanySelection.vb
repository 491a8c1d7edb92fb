Imports Brarozo.App.Conversion.Common
Imports Brarozo.App.Conversion.Business
Imports Brarozo.App.Conversion.ExceptionHandler
''' <summary>
''' Lists the companies supplied by UISupport in a padded data grid, lets the user tick which to
''' convert and pick a target folder for each, and hands the ticked rows back to UISupport. Load
''' builds the table style, binds a DataView over a DataSet copy of the company table, and shows
''' the licences left in Label3. Clicks, double-clicks and Space/Return all go through
''' InputControl, which records the current cell in m_lastRow and m_lastCol before
''' ValidateCompany and RollbackInvalidEntry read them. Grid column positions come from the
''' order the column styles are added, so every numeric column index used here depends on that
''' order. Cancel, Convert and closing all end in CleanUp, and State reports how far the form
''' got.
''' </summary>
Public Class CompanySelection

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Created in Load and used for the company list, the licence count and saving the
    ''' selection; CleanUp calls its CleanUp and sets it to Nothing.
    ''' </summary>
    Private m_ConversionBusiness As UISupport
    ''' <summary>
    ''' Company table as returned by GetCompanyLocations; the grid edits a merged copy held in a
    ''' DataSet, so selections are read back from the DataView's table rather than from this
    ''' one.
    ''' </summary>
    Private m_CompanyData As DataTable
    ''' <summary>
    ''' One table style kept for the life of the form; its GridColumnStyles also supply the
    ''' column passed to every EndEdit call.
    ''' </summary>
    Private m_GridTableStyle As New DataGridTableStyle
    ''' <summary>
    ''' Row and column of the cell last handled by InputControl; ValidateCompany and
    ''' RollbackInvalidEntry act on m_lastRow, so it must be set before either is called.
    ''' </summary>
    Private m_lastRow As Integer
    Private m_lastCol As Integer
    ''' <summary>
    ''' Progress marker exposed through State: Initialised and Loaded during Load, then
    ''' Cancelled, Closing or Started when the form ends.
    ''' </summary>
    Private m_State As Integer = ConversionState.Null
    ''' <summary>
    ''' Set once the apply-to-all question has been asked, so it is shown at most once per form
    ''' instance.
    ''' </summary>
    Private bQuestionAsked As Boolean = False

    ''' <summary>
    ''' Short company lists are padded with blank rows up to this many grid rows.
    ''' </summary>
    Private ReadOnly MAX_VISIBLE_ROWS As Integer = 15
    ''' <summary>
    ''' Lowest accepted data version; it is compared as a string, so the check relies on both
    ''' values being zero-padded in the same form.
    ''' </summary>
    Private Const PM_VERSION As String = "01.14"

    ''' <summary>
    ''' Raised at the end of Load, after the form has repainted.
    ''' </summary>
    Public Event Loaded(ByVal sender As Object, ByVal e As System.EventArgs)

#Region " Properties "

    Public Property State() As Integer
        Get
            Return m_State
        End Get
        Set(ByVal Value As Integer)
            m_State = Value
        End Set
    End Property

#End Region
    ''' <summary>
    ''' Releases the business object, company table and grid, then disposes the form. Each field
    ''' is set to Nothing after release, so a second call, such as the nested one during cancel,
    ''' skips those steps.
    ''' </summary>
    Private Sub CleanUp()
        If Me.m_ConversionBusiness IsNot Nothing Then
            Me.m_ConversionBusiness.CleanUp()
            Me.m_ConversionBusiness = Nothing
        End If

        If Me.m_CompanyData IsNot Nothing Then
            Me.m_CompanyData.Dispose()
            Me.m_CompanyData = Nothing
        End If

        If Me.CompanySelectionGrid IsNot Nothing Then
            Me.CompanySelectionGrid.Dispose()
            Me.CompanySelectionGrid = Nothing
        End If

        ' Close raises Closing, which sets State to Closing and calls CleanUp again; since the
        ' state is then no longer Cancelled, the nested call does not call Close a second
        ' time.
        If Me.State = ConversionState.Cancelled Then
            Me.Close()
        End If

        ' Runs even when Close was not called, so after a successful Convert the form is
        ' disposed here.
        Me.Dispose(True)
    End Sub

    ''' <summary>
    ''' Builds the table style and its column styles; Load calls it directly with placeholder
    ''' arguments rather than through an event.
    ''' </summary>
    Private Sub DisableGridRequirements(ByVal sender As Object, ByVal e As System.EventArgs)
        'Set Table style
        With m_GridTableStyle
            ' Must equal the DataTable and DataSet name set in BindDataToGrid, or the grid
            ' ignores this style and its hidden columns and widths.
            .MappingName = "Companies"
            .AlternatingBackColor = System.Drawing.Color.WhiteSmoke
            .BackColor = System.Drawing.Color.White
            .ForeColor = System.Drawing.Color.Black
            .GridLineColor = System.Drawing.Color.Black
            .GridLineStyle = DataGridLineStyle.Solid
            .HeaderBackColor = System.Drawing.Color.LightGray
            .HeaderFont = New Font("Courier", 10, FontStyle.Bold)
            .HeaderForeColor = System.Drawing.Color.Black
            .LinkColor = System.Drawing.Color.RoyalBlue
            .SelectionBackColor = System.Drawing.Color.RoyalBlue
            .SelectionForeColor = System.Drawing.Color.White
            .RowHeadersVisible = False
        End With

        'Create columns
        Dim ID As New System.Windows.Forms.DataGridTextBoxColumn
        Dim CompanyName As New System.Windows.Forms.DataGridTextBoxColumn
        Dim DataLocation As New System.Windows.Forms.DataGridTextBoxColumn
        Dim CompanyExists As New System.Windows.Forms.DataGridBoolColumn
        Dim IsFinalised As New System.Windows.Forms.DataGridBoolColumn
        Dim ConvertedDataLocation As New System.Windows.Forms.DataGridTextBoxColumn
        Dim ConvertCompany As New System.Windows.Forms.DataGridBoolColumn
        Dim Version As New System.Windows.Forms.DataGridTextBoxColumn
        Dim AllSameTY As New System.Windows.Forms.DataGridBoolColumn
        Dim CeasedTradingDate As New System.Windows.Forms.DataGridTextBoxColumn

        'ID
        With ID
            .MappingName = "ID"
            ' Zero width hides the column while keeping it in the style, and so in the grid's
            ' index numbering.
            .Width = 0
        End With

        'CompanyName
        With CompanyName
            .MappingName = "CompanyName"
            .HeaderText = "PAYE-Master Company"
            .Width = 165
            .TextBox.WordWrap = True
            .TextBox.Multiline = True
            .Alignment = HorizontalAlignment.Left
            .TextBox.Enabled = False
            .ReadOnly = True
        End With

        'PM Location
        With DataLocation
            .MappingName = "PMDataLocation"
            .HeaderText = "Company Location"
            .Width = 285
            .TextBox.WordWrap = True
            .TextBox.Multiline = True
            .Alignment = HorizontalAlignment.Left
            .NullText = ""
            .TextBox.Enabled = False
            .ReadOnly = True
        End With

        'CompanyExists
        With CompanyExists
            .MappingName = "CompanyExists"
            ' Hidden, but ValidateCompany reads it as grid column 2 to decide whether the
            ' company's location was found.
            .Width = 0
        End With

        'Finalised
        With IsFinalised
            .MappingName = "Finalised"
            .HeaderText = "Finalised"
            .Width = 70
            .ReadOnly = True
        End With

        'Converted Data Location
        With ConvertedDataLocation
            ' Target folder; InputControl fills it from the folder dialog on double-click, as
            ' grid column 5.
            .MappingName = "IPPDataLocation"
            .HeaderText = "Converted Company Location"
            .Width = 275
            .TextBox.WordWrap = True
            .TextBox.Multiline = True
            .Alignment = HorizontalAlignment.Left
            .NullText = ""
            .TextBox.Enabled = False
            .ReadOnly = True
        End With

        'Convert this Company
        With ConvertCompany
            ' The only editable column; ticks are handled by InputControl and read back as
            ' grid column 6.
            .MappingName = "Convert"
            .HeaderText = "Convert?"
            .Width = 70
            .ReadOnly = False
        End With

        'Version
        With Version
            .MappingName = "Version"
            .HeaderText = "PM DB Version"
            .Width = 105
            .TextBox.WordWrap = False
            .TextBox.Multiline = False
            .Alignment = Windows.Forms.HorizontalAlignment.Left
            .NullText = ""
            .TextBox.Enabled = False
            .ReadOnly = True
        End With

        With AllSameTY
            ' Hidden; ValidateCompany reads it as grid column 8 and asks the user before
            ' accepting a row where it is false.
            .MappingName = "AllInSameTaxYear"
            .HeaderText = "Tax Year Same"
            .Width = 0
            .FalseValue = False
            .TrueValue = True
            .ReadOnly = True
        End With

        'CeasedTradingDate
        With CeasedTradingDate
            .MappingName = "CeasedTradingDate"
            .HeaderText = "Ceased Trading"
            .Width = 120
            .TextBox.WordWrap = False
            .TextBox.Multiline = False
            .Alignment = Windows.Forms.HorizontalAlignment.Left
            .NullText = ""
            .TextBox.Enabled = False
            .ReadOnly = True
        End With
        ' The order of these Adds fixes the grid column indexes used elsewhere: 0 name, 1
        ' location, 2 exists, 3 version, 4 finalised, 5 target folder, 6 convert, 7 ID, 8 same
        ' tax year, 9 ceased date. Reordering them changes the meaning of every Item(row, n)
        ' call.
        With m_GridTableStyle.GridColumnStyles
            .Add(CompanyName)
            .Add(DataLocation)
            .Add(CompanyExists)
            .Add(Version)
            .Add(IsFinalised)
            .Add(ConvertedDataLocation)
            .Add(ConvertCompany)
            .Add(ID)
            .Add(AllSameTY)
            .Add(CeasedTradingDate)
        End With
        Me.CompanySelectionGrid.TableStyles.Add(m_GridTableStyle)

    End Sub

    ''' <summary>
    ''' Binds a DataView over a DataSet copy of the company table, padding short lists with
    ''' blank rows. Nothing is bound when the table is Nothing or empty, which leaves the grid
    ''' without rows so Load reports that no companies are available.
    ''' </summary>
    Private Sub BindDataToGrid(ByVal totalPMCompanies As Integer)
        If Me.m_CompanyData Is Nothing Then
            Exit Sub
        End If
        Try
            If Me.m_CompanyData.Rows.Count > 0 Then
                With Me.CompanySelectionGrid
                    ' Naming both the DataSet and the table Companies makes the table style's
                    ' MappingName match.
                    Dim ds As DataSet = New DataSet("Companies")
                    Me.m_CompanyData.TableName = "Companies"
                    ' Merge copies the rows into the DataSet, so grid edits change that copy
                    ' and m_CompanyData keeps its loaded values.
                    ds.Merge(Me.m_CompanyData)

                    Dim dv As DataView = New DataView(ds.Tables(0))
                    ' Users may edit cells but cannot add or delete rows through the grid.
                    dv.AllowDelete = False
                    dv.AllowEdit = True
                    dv.AllowNew = False

                    If Me.m_CompanyData.Rows.Count < Me.MAX_VISIBLE_ROWS Then
                        ' The loop below runs emptyRows + 1 times: with 4 companies emptyRows
                        ' is 10, giving 11 blank rows and 15 in total.
                        Dim emptyRows As Integer = Me.MAX_VISIBLE_ROWS - 1 - Me.m_CompanyData.Rows.Count
                        'We need to fill up 
                        dv.AllowNew = True
                        For i As Integer = 0 To emptyRows
                            ' This method does not actually create a new row in  
                            ' memory. Rather, it creates a new DataRowView object  
                            ' within the DataView object's internal list of  
                            ' DataRowView objects. By default, adding the DataRowView  
                            ' to the DataView does not add the DataRow to the  
                            ' underlying DataTable until the row is modified.  
                            dv.AddNew()
                            ' New rows sit after the real ones in the view; indexes 0, 5 and 6
                            ' here are the DataTable's own column positions, not the grid's
                            ' column-style positions.
                            dv(Me.m_CompanyData.Rows.Count + i)(0) = ""
                            dv(Me.m_CompanyData.Rows.Count + i)(5) = False
                            dv(Me.m_CompanyData.Rows.Count + i)(6) = False
                            ' In the previous call to AddNew, the DataRow was not   
                            ' been added to the underlying DataTable.  
                            ' It is now safe to disable adding new rows  
                            ' for the data view via the AllowNew property.  
                        Next
                        dv.AllowNew = False
                    End If
                    .DataSource = dv
                    .SetDataBinding(dv, "")

                End With
            End If
            totalPMCompanies = CShort(Me.m_CompanyData.Rows.Count)
        Catch ex As Exception
            ' Failures are only logged, so the grid may be left unbound.
            ExceptionLogger.LogException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Licences left as reported by UISupport, narrowed to Short; a value outside the Short
    ''' range throws OverflowException, which is not caught here.
    ''' </summary>
    Private Function GetNumberofCompanies() As Short
        Dim retNum As Short = 0
        retNum = CShort(Me.m_ConversionBusiness.GetTotalLicencesLeft)
        Return retNum
    End Function

    ''' <summary>
    ''' Shows a folder picker starting at the application path and returns the chosen path, or
    ''' an empty string on cancel or error. A chosen path that fails CheckFolderExists is still
    ''' returned after the message.
    ''' </summary>
    Private Function OpenFolderDialog() As String
        Dim openFolder As String = ""
        Dim folderDialog As New FolderBrowserDialog
        Try
            With folderDialog
                .RootFolder = Environment.SpecialFolder.MyComputer

                .SelectedPath = Utilities.GetAppPath
                .ShowNewFolderButton = True
                If .ShowDialog = Windows.Forms.DialogResult.OK Then
                    openFolder = .SelectedPath
                    If Utilities.CheckFolderExists(.SelectedPath) = False Then
                        MessageBox.Show("Error Locating Company Path", "Earnie Company Path Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If
            End With
        Catch ex As Exception
            MessageBox.Show("Error Locating Company Path " & ex.ToString, "Earnie Company Path Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        folderDialog.Dispose()
        Return openFolder
    End Function

    ''' <summary>
    ''' Clears the convert tick on m_lastRow, commits that cell without aborting the edit, and
    ''' moves the current row back to m_lastRow.
    ''' </summary>
    Private Sub RollbackInvalidEntry()
        CompanySelectionGrid.Item(m_lastRow, CompanySelectionColumns.Convert) = False
        CompanySelectionGrid.EndEdit(m_GridTableStyle.GridColumnStyles(CompanySelectionColumns.Convert), m_lastRow, False)
        CompanySelectionGrid.CurrentRowIndex = m_lastRow 'Rollback next accepted row.
    End Sub

    ''' <summary>
    ''' Checks the row at m_lastRow in a fixed order: location found, version at least
    ''' PM_VERSION, finalised, no ceased-trading date; the first failure clears the tick and,
    ''' when showDetails is true, explains why. A passing unticked row is then checked for all
    ''' pay frequencies in one tax year, and without showDetails such a row still passes.
    ''' </summary>
    Private Function ValidateCompany(ByVal showDetails As Boolean) As Boolean
        Dim result As Boolean = True
        Try
            ' Matches a cell whose text equals DBNull's text, as on a padding row; Exit
            ' Function then returns the default False, so callers treat the row as not
            ' convertible.
            If Convert.ToString(CompanySelectionGrid.Item(m_lastRow, CompanySelectionColumns.CompanyExists)) = DBNull.Value.ToString Then
                'Grid is still being initialised.
                Exit Function
            ElseIf Not CBool(CompanySelectionGrid.Item(m_lastRow, CompanySelectionColumns.CompanyExists)) Then 'Has to be true.
                'Company Location is not valid - Conversion Not Possible.
                RollbackInvalidEntry()
                result = False
                CompanySelectionGrid.Item(m_lastRow, CompanySelectionColumns.Convert) = False
                If showDetails Then
                    MessageBox.Show("Company's location can not be found - " + CompanySelectionGrid.Item(m_lastRow, CompanySelectionColumns.CompanyName).ToString + " cannot be converted.", "Invalid PAYE-Master Company", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End If
            ElseIf Convert.ToString(CompanySelectionGrid.Item(m_lastRow, CompanySelectionColumns.Version)) < PM_VERSION Then
                RollbackInvalidEntry()
                result = False
                CompanySelectionGrid.Item(m_lastRow, CompanySelectionColumns.Convert) = False
                If showDetails Then
                    MessageBox.Show("The Company data version " & CompanySelectionGrid.Item(m_lastRow, CompanySelectionColumns.Version).ToString & " is not compatible with this conversion tool. " & Environment.NewLine & Environment.NewLine & "Version 01.14 is required." & Environment.NewLine & Environment.NewLine & "If the company version is lower upgrade the company's data file." & Environment.NewLine & "If the company version is higher an up to date conversion tool is required.", "Invalid PAYE-Master Company", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End If
            ElseIf Not CBool(CompanySelectionGrid.Item(m_lastRow, CompanySelectionColumns.Finalised)) Then 'Has to be true.
                'Company is not finalised - Conversion Not Possible.
                RollbackInvalidEntry()
                result = False
                CompanySelectionGrid.Item(m_lastRow, CompanySelectionColumns.Convert) = False
                ' Column 1 is empty on padding rows, so no message is shown for them.
                If CompanySelectionGrid.Item(m_lastRow, CompanySelectionColumns.PMDataLocation).ToString.Length > 0 And showDetails Then
                    MessageBox.Show("Company has not been finalised - " + CompanySelectionGrid.Item(m_lastRow, CompanySelectionColumns.CompanyName).ToString + " cannot be converted.", "Invalid PAYE-Master Company", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End If
            ElseIf Convert.ToString(CompanySelectionGrid.Item(m_lastRow, CompanySelectionColumns.CeasedTradingDate)) <> "" Then 'Has to be empty
                'Company has ceased trading - Conversion Not Possible.
                RollbackInvalidEntry()
                result = False
                CompanySelectionGrid.Item(m_lastRow, CompanySelectionColumns.Convert) = False
                If CompanySelectionGrid.Item(m_lastRow, CompanySelectionColumns.PMDataLocation).ToString.Length > 0 And showDetails Then
                    MessageBox.Show("Company has ceased trading - " + CompanySelectionGrid.Item(m_lastRow, CompanySelectionColumns.CompanyName).ToString + " cannot be converted.", "Invalid PAYE-Master Company", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End If
            End If

            If result Then
                ' Only an unticked row is asked about, so unticking needs no answer. The tick is
                ' cleared before asking; a No answer also rolls the row back and fails it, while
                ' Yes leaves result True.
                If Not DataUtilities.GetSafeBoolean(CompanySelectionGrid.Item(m_lastRow, CompanySelectionColumns.AllInSameTaxYear)) And Not DataUtilities.GetSafeBoolean(CompanySelectionGrid.Item(m_lastRow, CompanySelectionColumns.Convert)) Then
                    CompanySelectionGrid.Item(m_lastRow, CompanySelectionColumns.Convert) = False
                    If showDetails Then
                        If MessageBox.Show("All pay frequencies are not in the same tax year - this may cause issues if you have active employees on pay frequencies in different tax years." & Environment.NewLine & Environment.NewLine & "Do you want to continue?", "PAYE-Master in Multiple Tax Years", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = Windows.Forms.DialogResult.No Then
                            RollbackInvalidEntry()
                            result = False
                        End If
                    End If
                End If
            End If

            ' An exception is logged and the function then ends without a Return, so it yields
            ' False.
            Return result
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
        End Try

    End Function

    ''' <summary>
    ''' Enables Convert and Select All only while at least one row of the bound table has
    ''' Convert set; the filter compares the boolean column with 1.
    ''' </summary>
    Private Sub RefreshProceedClick()
        'Enable setup only if there is atleast 1 record selected to convert.
        Try
            Dim totalSelectedRecords As DataRow() = DirectCast(Me.CompanySelectionGrid.DataSource, DataView).Table.Select("convert = 1")

            If totalSelectedRecords.Length < 1 Then
                Me.ProceedConvert.Enabled = False
                Me.btnSelectAll.Enabled = False
            Else
                Me.ProceedConvert.Enabled = True
                Me.btnSelectAll.Enabled = True
            End If
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Handles clicks, double-clicks and Space/Return: records the current cell, then acts by
    ''' column. Column 6 toggles the tick and moves one licence between the row and Label3;
    ''' column 5 on double-click picks a target folder.
    ''' </summary>
    Private Sub InputControl(Optional ByVal isDoubleClick As Boolean = False)
        Dim dlgr As DialogResult = Windows.Forms.DialogResult.No
        With CompanySelectionGrid
            ' Highlights the whole row only when column 0 has text, so padding rows are not
            ' selected.
            If Not Convert.ToString(.Item(.CurrentCell.RowNumber, CompanySelectionColumns.CompanyName)) = "" Then
                .Select(.CurrentCell.RowNumber)
            End If
            m_lastRow = .CurrentCell.RowNumber
            m_lastCol = .CurrentCell.ColumnNumber
            Select Case m_lastCol
                Case CompanySelectionColumns.Convert
                    ' Only a valid row may change. Example: with Label3 at 0003, ticking a row
                    ' sets it True and shows 0002, unticking shows 0003 again, and at 0000 a
                    ' tick is refused with a warning.
                    If ValidateCompany(True) Then
                        If DirectCast(.Item(m_lastRow, CompanySelectionColumns.Convert), Boolean) Then
                            'Reset the convert click to false
                            .Item(m_lastRow, CompanySelectionColumns.Convert) = False
                            Label3.Text = (CType(Label3.Text, Integer) + 1).ToString("0000")
                        ElseIf CType(Label3.Text, Integer) > 0 Then
                            .Item(m_lastRow, CompanySelectionColumns.Convert) = True
                            Label3.Text = (CType(Label3.Text, Integer) - 1).ToString("0000")
                        Else
                            .Item(m_lastRow, CompanySelectionColumns.Convert) = False
                            MessageBox.Show("You do not have enough Earnie Licences to choose this Company for conversion.", "PAYE-Master Companies Conversion", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        End If
                    Else
                        ' Invalid rows always end unticked.
                        .Item(m_lastRow, CompanySelectionColumns.Convert) = False
                    End If
                    ' Commits the edited cell so the value reaches the DataView.
                    .EndEdit(m_GridTableStyle.GridColumnStyles(CompanySelectionColumns.Convert), m_lastRow, False)
                Case CompanySelectionColumns.IPPDataLocation
                    ' Single clicks on column 5 do nothing.
                    If isDoubleClick Then
                        If CompanySelectionGrid.Item(m_lastRow, CompanySelectionColumns.PMDataLocation).ToString.Length > 0 Then

                            Dim openFolder As String = OpenFolderDialog()
                            ' The question is asked only the first time a non-empty folder is
                            ' chosen; dlgr stays No on every later call, so later choices
                            ' apply to one row.
                            If Not Me.bQuestionAsked And openFolder.Trim.Length > 0 Then
                                Me.bQuestionAsked = True
                                dlgr = MessageBox.Show("Apply this change for all companies?", "Converted Company Location", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                            End If
                            If dlgr = DialogResult.No Then
                                If openFolder.Trim.Length > 0 Then
                                    .Item(m_lastRow, CompanySelectionColumns.IPPDataLocation) = openFolder
                                    .EndEdit(m_GridTableStyle.GridColumnStyles(CompanySelectionColumns.IPPDataLocation), m_lastRow, False)
                                End If
                            Else
                                ' Yes writes the folder into every row the bound table holds.
                                Dim totalRecCount As Integer = DirectCast(Me.CompanySelectionGrid.DataSource, DataView).Table.Rows.Count
                                For rowIdx As Integer = 0 To totalRecCount - 1
                                    .CurrentRowIndex = rowIdx
                                    .Item(rowIdx, CompanySelectionColumns.IPPDataLocation) = openFolder
                                    .EndEdit(m_GridTableStyle.GridColumnStyles(CompanySelectionColumns.Convert), rowIdx, False)
                                Next
                            End If
                            .CurrentRowIndex = m_lastRow 'Rollback next accepted row.
                            .Refresh()
                        End If
                    End If
            End Select
            ' Repaints and commits the convert column for m_lastRow on every path, including
            ' columns with no action.
            .Update()
            .EndEdit(m_GridTableStyle.GridColumnStyles(CompanySelectionColumns.Convert), m_lastRow, False)
        End With
    End Sub

    Private Sub CancelConversion_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelConversion.Click
        ' Setting Cancelled first makes CleanUp close the form before disposing it.
        Me.m_State = ConversionState.Cancelled
        Me.CleanUp()
    End Sub

    ''' <summary>
    ''' Collects ticked rows from a copy of the bound table, saves them through
    ''' UpdateSelectedCompanies, then confirms large selections and ends the form with
    ''' DialogResult OK.
    ''' </summary>
    Private Sub ProceedConvert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ProceedConvert.Click

        Dim rowDataTable As New DataTable
        rowDataTable = DirectCast(Me.CompanySelectionGrid.DataSource, DataView).Table.Copy
        'Question Dialog
        Dim result As DialogResult = Windows.Forms.DialogResult.OK
        Dim actuallyConvert As New DataTable
        ' Copy then Clear keeps the schema without rows, so ImportRow adds the ticked rows
        ' with the same columns.
        actuallyConvert = rowDataTable.Copy()
        actuallyConvert.Clear()
        Dim myRow As DataRow

        Try
            For Each myRow In rowDataTable.Rows
                ' DirectCast fails on a DBNull Convert value; any failure in this loop cancels
                ' and cleans up the form.
                If DirectCast(myRow.Item("Convert"), Boolean) Then
                    actuallyConvert.ImportRow(myRow)
                End If
            Next

        Catch ex As Exception
            ExceptionLogger.LogException(ex)
            MessageBox.Show("A critical Error has occurred and the conversion can not proceed - please refer to conversion_errors.xml.", "PAYE-Master Companies Conversion", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.m_State = ConversionState.Cancelled
            Me.CleanUp()
            Exit Sub
        End Try

        ' saves the updated list of companies to be converted
        Me.m_ConversionBusiness.UpdateSelectedCompanies(actuallyConvert)

        'Enable setup only if there is atleast 1 record selected to convert.
        Dim totalSelectedRecords As DataRow() = DirectCast(Me.CompanySelectionGrid.DataSource, DataView).Table.Select("convert = 1")
        ' The selection is saved before this check, so the warning here and the Cancel choice
        ' below leave the saved list as it is and the form open.
        If totalSelectedRecords.Length < 1 Then
            MessageBox.Show("No companies have been chosen for processing within the conversion process.", "PAYE-Master Companies Conversion", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Else
            ' Ten or more rows trigger an OK/Cancel warning; for fewer, result stays OK.
            If totalSelectedRecords.Length >= 10 Then
                result = MessageBox.Show("Warning, the conversion process may take some time as you have chosen to convert " + totalSelectedRecords.Length.ToString + " PAYE-Master Companies, " + ControlChars.CrLf + ControlChars.CrLf + "are you sure you want to continue with the conversion process?", "PAYE-Master Companies Conversion", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning)
            End If
            If result = Windows.Forms.DialogResult.Cancel Then Exit Sub

            ' make sure the form result is OK as this is tested in the form manager to move on to the next step.
            Me.DialogResult = Windows.Forms.DialogResult.OK

            rowDataTable.Clear()
            rowDataTable.Dispose()
            rowDataTable = Nothing

            actuallyConvert.Clear()
            actuallyConvert.Dispose()
            actuallyConvert = Nothing

            ' State is not Cancelled here, so CleanUp disposes the form without calling Close.
            Me.CleanUp()

            ' Set after CleanUp, so Started is the last state recorded.
            m_State = ConversionState.Started
        End If
    End Sub

    Private Sub CompanySelection_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        Me.Focus()
        Me.BringToFront()
    End Sub

    ''' <summary>
    ''' Order matters: the table style must exist before binding so it applies, and data must be
    ''' bound before VisibleRowCount is checked.
    ''' </summary>
    Private Sub CompanySelection_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Label4.Text = "Version " & Application.ProductVersion
        m_State = ConversionState.Initialised
        Me.m_ConversionBusiness = New UISupport
        Me.m_CompanyData = m_ConversionBusiness.GetCompanyLocations
        Dim totalPMCompanies As Short = 0
        Me.DisableGridRequirements(Me, New EventArgs)
        Me.BindDataToGrid(totalPMCompanies)
        Dim licencesLeft As Short = Me.GetNumberofCompanies
        ' Label3 holds the licence counter as four digits, for example 7 becomes 0007;
        ' InputControl parses and rewrites it.
        Me.Label3.Text = (licencesLeft - totalPMCompanies).ToString("0000")
        With CompanySelectionGrid

            ' Needs both a bound row and a licence; with no companies BindDataToGrid binds
            ' nothing and VisibleRowCount is zero.
            If .VisibleRowCount > 0 And licencesLeft > 0 Then
                'Enable the Proceed to convert button if some valid rows exist and at least 1 licence is available.
                Me.ProceedConvert.Enabled = True
                Me.btnSelectAll.Enabled = True
            Else
                MessageBox.Show("No valid companies are available for processing within the conversion process.", "PAYE-Master Companies Conversion", MessageBoxButtons.OK, MessageBoxIcon.Warning)

                ' no company, disable convert button
                Me.ProceedConvert.Enabled = False
                Me.btnSelectAll.Enabled = False
            End If
        End With

        Me.m_State = ConversionState.Loaded

        Me.Refresh()
        ' Processes pending messages so the repaint happens before Loaded handlers run.
        Application.DoEvents()

        ' WhilsT THIS EVENT MAY NOT BE NEEDED IN THIS FORM (EVEN IN THIS SEQUENCE)
        ' IT IS HERE FOR CONSISTENCY WITH OTHER FORMS
        RaiseEvent Loaded(Me, New EventArgs)
    End Sub

    Private Sub CompanySelectionGrid_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CompanySelectionGrid.Click
        InputControl()
    End Sub

    Private Sub CompanySelectionGrid_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles CompanySelectionGrid.DoubleClick
        InputControl(True)
    End Sub

    ''' <summary>
    ''' Space or Return on the convert column goes to InputControl and is reported as handled,
    ''' so the grid does not also toggle the cell; every other key returns False without calling
    ''' the base method.
    ''' </summary>
    Protected Overloads Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Dim handled As Boolean = False
        If msg.Msg = 256 OrElse msg.Msg = 260 Then 'WM_KEYDOWN, WM_SYSKEYDOWN
            Select Case keyData
                Case Keys.Space, Keys.Return
                    If Me.CompanySelectionGrid.CurrentCell.ColumnNumber = CompanySelectionColumns.Convert Then
                        InputControl()
                        handled = True
                    End If
            End Select
        End If
        Return handled
    End Function

    Private Sub CompanySelection_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Setting Closing before CleanUp stops CleanUp from calling Close again while the form
        ' is already closing.
        Me.m_State = ConversionState.Closing

        Me.CleanUp()
    End Sub

    ''' <summary>
    ''' Toggles between select and unselect by the button's own text. ValidateCompany runs
    ''' without messages for each table row and only passing rows get the new value; m_lastRow
    ''' is set per row because ValidateCompany reads it.
    ''' </summary>
    Private Sub btnSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectAll.Click

        Dim convertStatus As Boolean = False
        If Me.btnSelectAll.Text = "Select &All" Then
            convertStatus = True
            Me.btnSelectAll.Text = "Unselect &All"
        Else
            Me.btnSelectAll.Text = "Select &All"
        End If

        With CompanySelectionGrid
            Dim totalRecCount As Integer = DirectCast(Me.CompanySelectionGrid.DataSource, DataView).Table.Rows.Count
            For rowIdx As Integer = 0 To totalRecCount - 1
                m_lastRow = rowIdx
                If Me.ValidateCompany(False) Then
                    ' The grid keeps each set value as an edit of its row until the current row
                    ' leaves that row; the last row's edit is ended after the loop. The convert
                    ' column's own edit of the row is dropped, so a later EndEdit keeps the value.
                    .CurrentRowIndex = rowIdx
                    .Item(rowIdx, CompanySelectionColumns.Convert) = convertStatus
                    .EndEdit(m_GridTableStyle.GridColumnStyles(CompanySelectionColumns.Convert), rowIdx, True)
                End If
            Next
            Me.BindingContext(.DataSource).EndCurrentEdit()
        End With

    End Sub

End Class
