''' <summary>
''' Acts as the business layer between the conversion screens and the data-access service, holding
''' one service object that every method drives by setting a request name on its input, calling
''' ProcessData and reading its output. VerifyLogin first computes the remaining licences from the
''' maximum-company and converted-company counts, then checks the password against the logon data.
''' GetCompanyLocations builds the company grid: it loads the company list, adds status columns and,
''' for each company found on disk, runs finalised, version, ceased-trading and tax-year lookups
''' before saving the row back. UpdateSelectedCompanies and GetConversionStatus send the user's
''' choices and read progress. Because all requests share the one service object, each call
''' overwrites the previous output, so the read of OutputData must follow its own ProcessData. After
''' CleanUp the field is Nothing and the instance cannot be used again.
''' </summary>
Public Class UISupport
    ''' <summary>
    ''' Shared by every method, so requests run one after another. Each request replaces
    ''' InputData.DataRequirement and the contents of OutputData.
    ''' </summary>
    Private m_DataConversionLayer As Brarozo.App.Conversion.DAL.ServiceBusiness
    ''' <summary>
    ''' Holds the last login problem for the caller to show. VerifyLogin clears it to empty once it
    ''' reaches a definite outcome.
    ''' </summary>
    Private m_ErrorDescription As String = ""

    Public Sub New()
        m_DataConversionLayer = New Brarozo.App.Conversion.DAL.ServiceBusiness()
    End Sub

    Public Property ErrorDescription() As String
        Get
            Return m_ErrorDescription
        End Get
        Set(ByVal Value As String)
            m_ErrorDescription = Value
        End Set
    End Property


    ' Checks the password entered by the client, against the records on the BRAROZO server
    ' to verify if they are vaid or not. Validates against Logon table.
    Public Function VerifyLogin(ByVal Password As String) As LoginResult
        ' Starts as Error with a message preset below, so any path that never reaches a clear
        ' answer reports Error with that text.
        Dim res As LoginResult = LoginResult.Error

        m_ErrorDescription = "An Error occurred when initialising Earnie conversion process - Please see conversion_errors.xml"

        'Check no more licences have been exceeded.
        If GetTotalLicencesLeft() < 0 Then
            m_ErrorDescription = ""
            Return LoginResult.NotEnoughLicences
        End If

        With m_DataConversionLayer
            Try
                .InputData.DataRequirement = "Logon"
                .ProcessData()
                If (.OutputData.DataCollection IsNot Nothing) Then
                    ' ContainsValue compares the password with the collection's values, not its
                    ' keys, so matching any stored value counts as success.
                    If .OutputData.DataCollection.ContainsValue(Password) Then
                        m_ErrorDescription = ""
                        res = LoginResult.Success
                    Else
                        ' The Count is used as the condition, so any non-zero count gives Failure.
                        ' An empty collection leaves the result as Error with its preset message.
                        If .OutputData.DataCollection.Count Then
                            m_ErrorDescription = ""
                            res = LoginResult.Failure
                        End If
                    End If
                End If
            Catch ex As Exception
                ' A thrown exception is logged and the method returns Error with the preset
                ' message.
                ExceptionHandler.ExceptionLogger.LogException(ex)
            End Try

        End With
        Return res
    End Function

    Public Function GetTotalLicencesLeft() As Integer
        Dim ret As Integer
        ' Worked example: a maximum of 10 with 10 converted gives 0, which VerifyLogin accepts.
        ' Both helpers return -1 when their lookup fails, so a failed maximum with 3 converted
        ' gives -4, which VerifyLogin rejects.
        ret = GetMaxLicences() - GetIPPCompaniesTotal()
        Return ret
    End Function

    ' Returns the total number of companies that have been previously 
    ' converted by IPP
    Private Function GetIPPCompaniesTotal() As Integer
        ' Stays -1 if the request throws, returns no table or returns no rows.
        Dim ret As Integer = -1
        With m_DataConversionLayer
            Try
                .InputData.DataRequirement = "COMPANIESTOTAL"
                .ProcessData()
            Catch ex As Exception
                ExceptionHandler.ExceptionLogger.LogException(ex)
            End Try
            Try
                If Not .OutputData.DataTable Is Nothing Then
                    If .OutputData.DataTable.Rows.Count > 0 Then
                        Try
                            ' DirectCast needs the cell to hold a boxed Integer exactly. Any other
                            ' type throws, the exception is logged and -1 is returned.
                            ret = DirectCast(.OutputData.DataTable.Rows(0).Item("CompaniesCount"), Integer)
                        Catch ex As Exception
                            ExceptionHandler.ExceptionLogger.LogException(ex)
                        End Try
                    End If
                End If
            Catch ex As Exception
                ExceptionHandler.ExceptionLogger.LogException(ex)
            End Try
        End With
        Return ret
    End Function

    ' Method to Retrieve from the KNDE Company table all records.
    Public Function GetCompanyLocations() As DataTable
        With m_DataConversionLayer
            Dim dt As New DataTable()
            Try
                ' The stored location list is cleared first so the rows saved later in the loop
                ' replace it rather than add to it.
                .InputData.DataRequirement = "ClearCompanyLocations"
                .ProcessData()
            Catch ex As Exception
                ExceptionHandler.ExceptionLogger.LogException(ex)
            End Try
            Try
                .InputData.DataRequirement = "PMCompanyLocations"
                .ProcessData()
            Catch ex As Exception
                ExceptionHandler.ExceptionLogger.LogException(ex)
            End Try
            Dim RowsCount As Integer
            Try
                ' The copy lets the columns be added and renamed without touching the service's
                ' own table. If no table came back, this throws, RowsCount stays 0 and the loop
                ' below is skipped.
                dt = .OutputData.DataTable.Copy()
                RowsCount = dt.Rows.Count()
                dt.Columns.Add("CompanyExists", Type.GetType("System.Boolean"))
                dt.Columns.Add("IPPDataLocation", Type.GetType("System.String"))
                dt.Columns.Add("Finalised", Type.GetType("System.Boolean"))
                dt.Columns.Add("Convert", Type.GetType("System.Boolean"))
                ' The renamed columns are what the rest of this method and UpdateSelectedCompanies
                ' read, as PMDataLocation and ID.
                dt.Columns("filepath").ColumnName() = "PMDataLocation" 'rename column.
                dt.Columns("CompanyID").ColumnName() = "ID" 'rename column.
                dt.Columns.Add("Version", Type.GetType("System.String"))
                dt.Columns.Add("AllInSameTaxYear", Type.GetType("System.Boolean"))
                dt.Columns.Add("CeasedTradingDate", Type.GetType("System.String"))
            Catch ex As Exception
                ExceptionHandler.ExceptionLogger.LogException(ex)
            End Try
            Dim pmdblocation As String = ""
            Dim companyexists As Boolean = False

            If RowsCount > 0 Then
                For Each row As DataRow In dt.Rows
                    companyexists = False
                    ' Accepting first clears any pending state, so the edits below become the
                    ' row's only changes.
                    row.AcceptChanges()
                    row.BeginEdit()
                    Try
                        pmdblocation = row.Item("PMDataLocation").ToString()
                        ' For example, ID 7 with name "Acme" becomes "7 - Acme".
                        row.Item("CompanyName") = row.Item("ID").ToString & " - " & row.Item("CompanyName").ToString
                        row.Item("Finalised") = False
                        row.Item("CompanyExists") = False
                        row.Item("IPPDataLocation") = Common.Utilities.GetAppPath()
                        row.Item("Convert") = False
                        ' Only companies whose location passes this check get the detailed lookups
                        ' below. Other rows keep the defaults set above.
                        companyexists = .CheckPMCompanyExist(pmdblocation)
                        row.Item("CompanyExists") = companyexists
                        row.Item("CeasedTradingDate") = ""
                    Catch ex As Exception
                        ExceptionHandler.ExceptionLogger.LogException(ex)
                    End Try
                    If companyexists = True Then

                        Try
                            .InputData.Company = "000"
                        Catch ex As Exception
                            ExceptionHandler.ExceptionLogger.LogException(ex)
                        End Try

                        Try
                            .InputData.DataRequirement = "FinalisedStatusStat"
                            .PMDBLocation = pmdblocation
                            .ProcessData()
                        Catch ex As Exception
                            ExceptionHandler.ExceptionLogger.LogException(ex)
                        End Try
                        ' InError is reset only once per row, after all lookups, so an error in an
                        ' earlier lookup also sends the later checks to their fallback values.
                        If .InError Then
                            row.Item("Finalised") = False
                        Else
                            ' Finalised becomes True only when the Stat, NI and TAX requests all
                            ' run without error and all return no rows.
                            If .OutputData.DataTable.Rows.Count > 0 Then
                                row.Item("Finalised") = False
                            Else
                                Try
                                    .InputData.DataRequirement = "FinalisedStatusNI"
                                    .PMDBLocation = pmdblocation
                                    .ProcessData()
                                Catch ex As Exception
                                    ExceptionHandler.ExceptionLogger.LogException(ex)
                                End Try
                                If .InError Then
                                    row.Item("Finalised") = False
                                Else
                                    If .OutputData.DataTable.Rows.Count = 0 Then
                                        'Check the tax data is current
                                        Try
                                            ' This request sets no PMDBLocation and relies on the
                                            ' location already set for the NI request.
                                            .InputData.DataRequirement = "FinalisedStatusTAX"
                                            .ProcessData()
                                            If .OutputData.DataTable.Rows.Count = 0 Then
                                                row.Item("Finalised") = True
                                            Else
                                                row.Item("Finalised") = False
                                            End If
                                        Catch ex As Exception
                                            ExceptionHandler.ExceptionLogger.LogException(ex)
                                        End Try
                                    End If
                                End If
                            End If
                        End If
                        Try
                            .InputData.DataRequirement = "VersionStat"
                            .PMDBLocation = pmdblocation
                            .ProcessData()
                            ' Rows(0) throws when the request returns no rows. The exception is
                            ' logged and Version keeps its empty database value unless InError is
                            ' set.
                            row.Item("Version") = Convert.ToString(.OutputData.DataTable.Rows(0).Item("Version"))
                        Catch ex As Exception
                            ExceptionHandler.ExceptionLogger.LogException(ex)
                        End Try
                        If .InError Then
                            row.Item("Version") = ""
                        End If

                        Try
                            .InputData.DataRequirement = "CeasedTradingDate"
                            .PMDBLocation = pmdblocation
                            .ProcessData()
                            Dim CeasedTradingDate As String = Convert.ToString(.OutputData.DataTable.Rows(0).Item("CeasedTradingDate"))
                            Dim FormattedCeasedTradingDate As String

                            If CeasedTradingDate = "" Then
                                row.Item("CeasedTradingDate") = ""
                            Else
                                ' The stored value is read as year, month and day digits in
                                ' YYYYMMDD order and written as DD/MM/YYYY; for example "12345678"
                                ' becomes "78/56/1234". A value shorter than eight characters
                                ' throws inside this Try and is logged.
                                FormattedCeasedTradingDate = CeasedTradingDate.Substring(6, 2) & "/" & CeasedTradingDate.Substring(4, 2) & "/" & CeasedTradingDate.Substring(0, 4)
                                row.Item("CeasedTradingDate") = FormattedCeasedTradingDate
                            End If

                        Catch ex As Exception
                            ExceptionHandler.ExceptionLogger.LogException(ex)
                        End Try

                        Try
                            .InputData.DataRequirement = "PayFrequencyTaxYearStatus"
                            .PMDBLocation = pmdblocation
                            .ProcessData()
                            Dim pen_end_yr_end As Integer
                            Dim pen_end_yr_end_comp As Integer
                            Dim pen_end_yr_end_avc As Integer
                            Dim pen_end_yr_end_fsc As Integer
                            Dim local_yr_end As Integer
                            Dim arr As System.Collections.ArrayList
                            pen_end_yr_end = Common.DataUtilities.GetSafeInt(.OutputData.DataTable.Rows(0).Item("PEndYearEndW"))
                            pen_end_yr_end_comp = Common.DataUtilities.GetSafeInt(.OutputData.DataTable.Rows(0).Item("PEndYearEnd2"))
                            pen_end_yr_end_avc = Common.DataUtilities.GetSafeInt(.OutputData.DataTable.Rows(0).Item("PEndYearEnd4"))
                            pen_end_yr_end_fsc = Common.DataUtilities.GetSafeInt(.OutputData.DataTable.Rows(0).Item("PEndYearEndM"))
                            arr = New System.Collections.ArrayList()
                            arr.Add(pen_end_yr_end)
                            arr.Add(pen_end_yr_end_comp)
                            arr.Add(pen_end_yr_end_avc)
                            arr.Add(pen_end_yr_end_fsc)
                            ' After an ascending sort the last element is the largest of the four
                            ' year-end values.
                            arr.Sort()
                            local_yr_end = Common.DataUtilities.GetSafeInt(arr(arr.Count - 1))
                            ' A zero means that frequency is unused, so it passes. For example, 5,
                            ' 5, 0, 5 gives True, while 4, 5, 0, 5 gives False because 4 is not
                            ' the maximum 5.
                            If ((pen_end_yr_end = 0) Or (pen_end_yr_end = local_yr_end)) And ((pen_end_yr_end_comp = 0) Or (pen_end_yr_end_comp = local_yr_end)) And ((pen_end_yr_end_avc = 0) Or (pen_end_yr_end_avc = local_yr_end)) And ((pen_end_yr_end_fsc = 0) Or (pen_end_yr_end_fsc = local_yr_end)) Then
                                row.Item("AllInSameTaxYear") = True
                            Else
                                row.Item("AllInSameTaxYear") = False
                            End If
                        Catch ex As Exception
                            ExceptionHandler.ExceptionLogger.LogException(ex)
                        End Try
                        If .InError Then
                            ' On a service error the tax-year check is treated as passed.
                            row.Item("AllInSameTaxYear") = True
                        End If

                    End If

                    ' The row's edits are committed before it is saved, and the error state is
                    ' cleared so the save and the next row start clean.
                    row.EndEdit()
                    row.AcceptChanges()
                    .InError = False
                    .ErrorDesc = ""
                    Try
                        .InputData.DataRequirement = "AddConversionCompanyLocations"
                        ' The whole table is passed together with CurrentRow, so the service saves
                        ' the one row it points at.
                        .InputData.DataTable = dt
                        .CurrentRow = row
                        .ProcessData()
                    Catch ex As Exception
                        ExceptionHandler.ExceptionLogger.LogException(ex)
                    End Try
                Next

            End If
            ' A copy is returned so the caller's grid is separate from the table held here. It is
            ' empty when loading failed.
            Return dt.Copy
        End With

    End Function


    Private Function GetMaxLicences() As Int16
        ' Stays -1 on any failure, which GetTotalLicencesLeft turns into a negative count of
        ' licences left.
        Dim ret As Int16 = -1
        With m_DataConversionLayer
            Try
                .InputData.DataRequirement = "CompanyCount"
                .ProcessData()
            Catch ex As Exception
                ExceptionHandler.ExceptionLogger.LogException(ex)
            End Try
            Try
                If Not .OutputData.DataTable Is Nothing Then
                    If .OutputData.DataTable.Rows.Count > 0 Then
                        Try
                            ' As with the company total, the cell must hold a boxed Int16 exactly
                            ' or the cast throws and -1 is kept.
                            ret = DirectCast(.OutputData.DataTable.Rows(0).Item("MaxCompanies"), Int16)
                        Catch ex As Exception
                            ExceptionHandler.ExceptionLogger.LogException(ex)
                        End Try

                    End If
                End If
            Catch ex As Exception
                ExceptionHandler.ExceptionLogger.LogException(ex)
            End Try

        End With
        Return ret

    End Function

    Public Sub UpdateSelectedCompanies(ByVal userChanges As DataTable)

        With m_DataConversionLayer
            ' The request setup sits outside any Try, so a failure here reaches the caller.
            ' Failures inside the loop are logged per row, and the loop moves on to the next row.
            .InputData.DataRequirement = "UpdateSelectedCompanies"
            .InputData.DataTable = userChanges
            .InputData.CriteriaValues = New ArrayList
            ' A single criteria slot is created once and overwritten with each row's ID before its
            ' ProcessData call.
            .InputData.CriteriaValues.Add(0)
            Dim pmlocation As String = ""
            For Each row As DataRow In .InputData.DataTable.Rows
                Try
                    .CurrentRow = row
                    .InputData.CriteriaValues(0) = row.Item("ID").ToString
                    pmlocation = row.Item("PMDataLocation").ToString()
                    ' The company number is derived from the row's PMDataLocation for each row.
                    .InputData.Company = Common.Utilities.GetPMCompanyNumber(pmlocation) 'local company number
                    .ProcessData()
                Catch ex As Exception
                    ExceptionHandler.ExceptionLogger.LogException(ex)
                End Try
            Next

        End With
    End Sub

    Public Function GetConversionStatus() As DataTable
        With m_DataConversionLayer
            Try
                .InputData.DataRequirement = "ConversionStatus"
                .ProcessData()
            Catch ex As Exception
                ExceptionHandler.ExceptionLogger.LogException(ex)
            End Try
            ' The table is read even after a logged failure, so the caller may get the output left
            ' by an earlier request or Nothing.
            Return .OutputData.DataTable
        End With

    End Function


    Public Sub CleanUp()
        ' The service's own CleanUp runs before the reference is dropped. Any later call on this
        ' instance fails because the field is Nothing.
        If Not m_DataConversionLayer Is Nothing Then m_DataConversionLayer.CleanUp()
        m_DataConversionLayer = Nothing
    End Sub

    Public Shared Sub ExitCleanUp()
        ' The Shared cleanup needs no instance, so it can run at application exit after individual
        ' instances are gone.
        Brarozo.App.Conversion.DAL.ServiceBusiness.ExitCleanUp()
    End Sub

End Class
