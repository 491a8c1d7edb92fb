Imports Brarozo.App.Conversion.DAL
Imports Brarozo.App.Conversion.Common
Imports Brarozo.App.Conversion.ExceptionHandler

Partial Public Class ComplexTypes : Implements IFlow

#Region " Class Level Variables "

#End Region


#Region " Private Methods "

    ''' <summary>
    ''' Returns True only when the first contact row has every mandatory contact field and the three
    ''' address fields from whichever address source that row selects. A fetch that fails returns
    ''' False, and so does any exception, which is logged.
    ''' </summary>
    Private Function AEWAdminComplete() As Boolean
        Dim blnStatus As Boolean = True
        Dim dr As DataRow
        Dim ReturnValue As Boolean
        Dim blnHasMandatoryFieldsDataMissing As Boolean

        Try
            blnHasMandatoryFieldsDataMissing = False

            'Get WPR Contact fields
            blnStatus = GetPMEntities("GetCompanyWPRContact", Nothing)

            If blnStatus Then
                If Me.m_DALService.OutputData.DataTable.Rows.Count > 0 Then
                    ' Only the first row is checked; any further rows in the result are ignored.
                    Me.m_CompContactTable = Me.m_DALService.OutputData.DataTable.Copy()

                    dr = Me.m_CompContactTable.Rows(0)

                    ' Each test below only ever sets the flag and never clears it, so one blank
                    ' field is enough to fail the whole check, and every field is still tested
                    ' after the first miss.
                    If DataUtilities.GetSafeString(dr("WPRContactName")).Length = 0 Then blnHasMandatoryFieldsDataMissing = True
                    If DataUtilities.GetSafeString(dr("WPRContactCountry")).Length = 0 Then blnHasMandatoryFieldsDataMissing = True
                    If DataUtilities.GetSafeString(dr("WPRContactTel")).Length = 0 Then blnHasMandatoryFieldsDataMissing = True
                    If DataUtilities.GetSafeString(dr("WPRContactEmail")).Length = 0 Then blnHasMandatoryFieldsDataMissing = True
                    If DataUtilities.GetSafeString(dr("WPRContactSignatory")).Length = 0 Then blnHasMandatoryFieldsDataMissing = True

                    ' When the row says to use company details, the company address (CoAddr1,
                    ' CoAddr2, CoPCode) is checked in place of the WPR contact address. For
                    ' example, a row with this flag set and an empty WPRContactPostcode still
                    ' passes if CoPCode is filled.
                    If DataUtilities.GetSafeBoolean(dr("WPRContactUseCompanyDetails")) Then
                        If DataUtilities.GetSafeString(dr("CoAddr1")).Length = 0 Then blnHasMandatoryFieldsDataMissing = True
                        If DataUtilities.GetSafeString(dr("CoAddr2")).Length = 0 Then blnHasMandatoryFieldsDataMissing = True
                        If DataUtilities.GetSafeString(dr("CoPCode")).Length = 0 Then blnHasMandatoryFieldsDataMissing = True
                    Else
                        If DataUtilities.GetSafeString(dr("WPRContactAddress1")).Length = 0 Then blnHasMandatoryFieldsDataMissing = True
                        If DataUtilities.GetSafeString(dr("WPRContactAddress2")).Length = 0 Then blnHasMandatoryFieldsDataMissing = True
                        If DataUtilities.GetSafeString(dr("WPRContactPostcode")).Length = 0 Then blnHasMandatoryFieldsDataMissing = True
                    End If

                End If

                ' Reached with the flag still False when the fetch returned no rows, so an empty
                ' result gives True.
                ReturnValue = Not blnHasMandatoryFieldsDataMissing
            Else
                Return blnStatus
            End If
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
            blnStatus = False
            ReturnValue = blnStatus
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Checks that the fields needed by the chosen output file type are filled in, using the
    ''' OutputFile value of the first row as a selector from 1 to 8.
    ''' </summary>
    Private Function AEWOutputComplete() As Boolean
        Dim blnStatus As Boolean = True
        Dim dr As DataRow
        Dim blnMissing As Boolean
        Dim ReturnValue As Boolean

        Try
            blnMissing = False

            blnStatus = GetPMEntities("GetAEWStepEightFields", Nothing)

            If blnStatus Then
                If m_DALService.OutputData.DataTable.Rows.Count > 0 Then
                    ' dr comes from this copy, not from OutputData, which the group and source
                    ' checks in cases 1 and 8 fetch into again.
                    m_AEWProgress = m_DALService.OutputData.DataTable.Copy

                    dr = m_AEWProgress.Rows(0)

                    ' A missing or unreadable value falls back to 0, which the range test below
                    ' treats as nothing to check.
                    Dim StepId As Long = DataUtilities.GetSafeLong(dr("OutputFile"), 0L)

                    ' Values outside 1 to 8 skip all checks, and 2 has no Case, so both pass. For
                    ' example, 5 needs OutputCategory, PayGroup and UniqueID filled, while 3 or 4
                    ' need only OutputCategory.
                    If StepId > 0 AndAlso StepId <= 8 Then
                        Select Case StepId
                            ' Both lookups run even when the first has already flagged a miss.
                            Case 1 : If HasNoWPRNestGroups() Then blnMissing = True
                                If HasNoWPRNestSources() Then blnMissing = True
                            Case 3, 4 : If DataUtilities.GetSafeString(dr("OutputCategory")).Length = 0 Then blnMissing = True
                            Case 5 : If DataUtilities.GetSafeString(dr("OutputCategory")).Length = 0 Then blnMissing = True
                                If DataUtilities.GetSafeString(dr("PayGroup")).Length = 0 Then blnMissing = True
                                If DataUtilities.GetSafeString(dr("UniqueID")).Length = 0 Then blnMissing = True
                            Case 6 : If DataUtilities.GetSafeString(dr("WorkerGroup")).Length = 0 Then blnMissing = True
                                If DataUtilities.GetSafeString(dr("UniqueID")).Length = 0 Then blnMissing = True
                            Case 7 : If DataUtilities.GetSafeString(dr("WorkerGroup")).Length = 0 Then blnMissing = True
                                If DataUtilities.GetSafeString(dr("PayGroup")).Length = 0 Then blnMissing = True
                            Case 8 : If HasNoWPRNestGroups() Then blnMissing = True
                        End Select
                    End If
                End If

                ReturnValue = Not blnMissing
            Else
                Return blnStatus
            End If
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
            blnStatus = False
            ReturnValue = blnStatus
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Returns the PayPF flag of the first row whose PayNo is 1. If the fetch succeeds but no row
    ''' has PayNo 1, it returns True. A failed fetch returns False.
    ''' </summary>
    Private Function GetPensionableRate() As Boolean
        Dim ReturnValue As Boolean
        Dim blnStatus As Boolean = False
        Dim dr As DataRow

        Try
            blnStatus = GetPMEntities("GetPayDeds", Nothing)

            If blnStatus Then
                With m_DALService
                    m_CompPayDeds = .OutputData.DataTable.Copy()

                    For Each dr In m_CompPayDeds.Rows
                        ' CInt and CBool throw on DBNull, and an exception here is logged and
                        ' gives False.
                        If CInt(dr("PayNo")) = 1 Then
                            Return CBool(dr("PayPF"))
                        End If
                    Next
                End With
            End If

            Return blnStatus
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
            blnStatus = False
            ReturnValue = blnStatus
        End Try

        Return ReturnValue
    End Function

    Private Function HasNoWPRNestGroups() As Boolean
        Dim ReturnValue As Boolean
        Dim blnStatus As Boolean = False

        Try
            blnStatus = GetPMEntities("GetWPRNestGroups", Nothing)

            If blnStatus Then
                ' True only when the fetch succeeds and returns zero rows. A failed fetch or an
                ' exception returns False, which callers read as groups being present.
                ReturnValue = m_DALService.OutputData.DataTable.Rows.Count = 0
            Else
                Return blnStatus
            End If
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
            blnStatus = False
            ReturnValue = blnStatus
        End Try

        Return ReturnValue
    End Function

    Private Function HasNoWPRNestSources() As Boolean
        Dim ReturnValue As Boolean
        Dim blnStatus As Boolean = False

        Try
            ' Same pattern as HasNoWPRNestGroups, applied to the source list, with the entity name
            ' kept exactly as written here.
            blnStatus = GetPMEntities("GeWPRNestSources", Nothing)

            If blnStatus Then
                ReturnValue = m_DALService.OutputData.DataTable.Rows.Count = 0
            Else
                Return blnStatus
            End If
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
            blnStatus = False
            ReturnValue = blnStatus
        End Try

        Return ReturnValue
    End Function


#End Region
End Class
