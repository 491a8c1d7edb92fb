Imports System.Windows.Forms
Imports Brarozo.App.Conversion.DAL
Imports Brarozo.App.Conversion.ExceptionHandler

''' <summary>
''' Runs the whole conversion. It reads the selected companies and, for each one, runs the
''' simple-types stage, then the complex-types stage only if the simple stage validated, then
''' reports through events. ConversionInitialise must run first, because the CompletedStage handler
''' reads m_stages.Count.
''' </summary>
Public Class Processing
    Implements IDisposable

#Region " Events "
    ''' <summary>
    ''' CompletedStage is raised once per company with the company name as sender. TypeStageComplete
    ''' relays each stage event of the per-company helpers, and CompaniesSelected is raised with the
    ''' company count as sender.
    ''' </summary>
    Public Event CompletedStage(ByVal sender As Object, ByVal e As ConversionEventArgs)
    Public Event ProcessComplete(ByVal sender As Object, ByVal e As ConversionEventArgs)
    Public Event CompaniesSelected(ByVal sender As Object, ByVal e As ConversionEventArgs)
    Public Event ProcessStarted(ByVal sender As Object, ByVal e As ConversionEventArgs)
    Public Event TypeStageComplete(ByVal sender As Object, ByVal e As ConversionEventArgs)
#End Region

#Region " Member Variables "
    Private m_DataConversionLayer As ServiceBusiness
    Private m_ConversionStarted As Boolean = False
    Private m_ConversionFinished As Boolean = False
    Private m_CurrentStage As Integer = 0
    Private m_ConversionInitialised As Boolean = False
    Private m_stages As Hashtable
    ''' <summary>
    ''' One instance is shared by every event and company. Field initialisers run in order, so
    ''' m_stages is still Nothing here, and SetUpStages later assigns a new table without touching
    ''' these args.
    ''' </summary>
    Private m_eventArgs As New ConversionEventArgs(False, "", "", m_stages)
    ''' <summary>
    ''' Filled in step by GetSelectCompanies, so index i in both lists refers to the same company;
    ''' ids are held as strings.
    ''' </summary>
    Private m_SelectedPMCompanies As ArrayList
    Private m_SelectedPMCompanyNames As ArrayList
    Private m_SelectedIPPCompanies As ArrayList
    Private m_SelectedCompanyCount As Integer = 0
    Private m_TypeStagesCompleted As Integer = 0
#End Region

#Region " Constructor "
    ''' <summary>
    ''' Wires this class's own events to its bookkeeping handlers; because they are added first,
    ''' they run before any handler a caller adds later.
    ''' </summary>
    Public Sub New()
        AddHandler ProcessStarted, AddressOf ProcessStartedBusiness
        AddHandler CompaniesSelected, AddressOf ProcessCompaniesSelected
        AddHandler CompletedStage, AddressOf CompletedStageBusiness
        AddHandler ProcessComplete, AddressOf ProcessCompleteBusiness
        m_DataConversionLayer = New ServiceBusiness()
    End Sub
#End Region

    Public Sub AppInitialiseErrorsLog()
        With m_DataConversionLayer
            .InitialiseErrorsLog()
        End With
    End Sub

#Region " Sub Routines "

    ''' <summary>
    ''' Builds the stage table and raises ProcessStarted. It must be called before Convert, and the
    ''' table it returns is the same one Convert returns.
    ''' </summary>
    Public Function ConversionInitialise() As Hashtable
        SetUpStages()

        RaiseEvent ProcessStarted(Me, m_eventArgs)

        Return m_stages

    End Function

    Public Function Convert() As Hashtable
        Dim i As Integer
        Dim PMCompanyNumber As Integer = 0
        Dim IPPCompanyNumber As Integer = 0
        Dim PMCompanyName As String = ""
        Dim CurrentResult As Boolean = True
        Dim PMDBLocationStore As String
        Dim IPPDBLocationStore As String

        ' Reloads the selected companies on each call, discarding the lists from any earlier call,
        ' and then clears their stored statuses.
        GetSelectCompanies()

        ' Clear all statuses for each company
        ClearConversionStatuses()

        If m_SelectedPMCompanies.Count > 0 Then
            RaiseEvent CompaniesSelected(m_SelectedPMCompanies.Count, m_eventArgs)
            ' Process Companies
            For i = 0 To m_SelectedPMCompanies.Count - 1
                ' Each company starts with no result, name or locations of its own yet, so nothing
                ' from the previous company decides its stages or its clean-up; one whose complex
                ' stage does not run is taken out again.
                CurrentResult = False
                m_eventArgs.ConversionResult = False
                PMCompanyName = ""

                ' Replaced by the simple helper's adjustments later in the iteration; this new
                ' instance is only a default.
                Dim myConvertedAdjustmentsHelper As New ConvertedAdjustments()

                'My simple types are implemented in the one large class
                'Therefore as much as possible is isolated into methods to simplify code
                Dim SimpleTypesHelper As New SimpleTypes
                AddHandler SimpleTypesHelper.CompletedStage, AddressOf TypesCompletedStage

                ' Uses same field for both PAYE-Master and IPP Companies - initial as PAYE-Master
                PMCompanyNumber = CInt(m_SelectedPMCompanies(i))

                'In the case of the IPPCompanyNumber, we need to set it to Payrole+1
                'CR0022 - the Payrole record number is now being used. The Company Code is not
                'expected to be identical between the two systems as this gives a significant
                'reduction in the number of errors reported.
                IPPCompanyNumber = GetNextIPPCompany()

                ' DoEvents lets the Windows Forms message loop run between steps so the UI
                ' repaints; event handlers may run here too.
                Application.DoEvents()

                With SimpleTypesHelper
                    .CurrentStatus = ConversionFlowStatuses.Started

                    ' Get the company info from eadmin
                    With .DALService
                        Try
                            ' Asks the service for the company's row, with the PM company number
                            ' as the only criterion.
                            .InputData.DataRequirement = "ConversionCompanyLocations"
                            .InputData.CriteriaValues = New ArrayList
                            .InputData.CriteriaValues.Add(PMCompanyNumber.ToString())
                            .ProcessData()
                            Application.DoEvents()
                        Catch ex As Exception
                            ExceptionLogger.LogException(ex)
                        End Try

                        ' If the lookup failed or found nothing, the helper keeps its unset
                        ' name and locations, and the conversion still goes on.
                        If (.OutputData.DataTable IsNot Nothing) AndAlso (.OutputData.DataTable.Rows.Count > 0) Then
                            Try
                                .CurrentRow = .OutputData.DataTable.Rows(0)

                                ' Set the company name and company number
                                SimpleTypesHelper.PMCompanyName = .CurrentRow("CompanyName").ToString()
                                'Fault 4805
                                PMCompanyName = SimpleTypesHelper.PMCompanyName
                                SimpleTypesHelper.PMDBLocation = .CurrentRow("PMDataLocation").ToString()
                                SimpleTypesHelper.IPPDBLocation = .CurrentRow("IPPDataLocation").ToString()

                                Application.DoEvents()
                            Catch ex As Exception
                                ExceptionLogger.LogException(ex)
                            End Try
                        End If
                    End With


                    ' Process the simple component of the company
                    PMDBLocationStore = SimpleTypesHelper.PMDBLocation
                    ' The locations are saved before the helper is released, because the complex
                    ' stage needs the same PM and IPP databases.
                    IPPDBLocationStore = SimpleTypesHelper.IPPDBLocation
                    Application.DoEvents()
                    Try
                        ' Initialise gets the new IPP company number, and Company then holds it as
                        ' four digits, so 42 becomes "0042".
                        .Initialise(IPPCompanyNumber)
                        .Company = IPPCompanyNumber.ToString("0000")
                        .Process()
                        ' Validate's answer decides whether the complex stage runs. If Process
                        ' throws first, ConversionResult stays False, as set for this company.
                        m_eventArgs.ConversionResult = .Validate()
                    Catch ex As Exception
                        ExceptionLogger.LogException(ex)
                    End Try

                    ' Taken after the Try block, so it runs even when processing failed; the
                    ' result is handed to the complex stage as IPPAdjustments.
                    myConvertedAdjustmentsHelper = SimpleTypesHelper.GetOtherAdjustments()

                    ' Dispose of resources
                    .CleanUp()
                    SimpleTypesHelper = Nothing
                End With

                ' Only process if requested
                If m_eventArgs.ConversionResult Then
                    ' Process the complex component of the company
                    Dim ComplexTypesHelper As New ComplexTypes()
                    AddHandler ComplexTypesHelper.CompletedStage, AddressOf TypesCompletedStage
                    With ComplexTypesHelper
                        ' Reuses the locations, company name and adjustments gathered in the
                        ' simple stage.
                        .IPPDBLocation = IPPDBLocationStore
                        .PMDBLocation = PMDBLocationStore
                        .CurrentStatus = ConversionFlowStatuses.Started
                        .ConversionCompanyName = PMCompanyName
                        .IPPAdjustments = myConvertedAdjustmentsHelper
                        Application.DoEvents()

                        Try
                            .Initialise(IPPCompanyNumber)
                            .Company = IPPCompanyNumber.ToString("0000")
                            ' Only this call sets CurrentResult. A company whose complex stage is
                            ' skipped keeps the False set at the start of its iteration.
                            CurrentResult = .Process()
                            m_eventArgs.ConversionResult = .Validate()
                            Application.DoEvents()
                        Catch ex As Exception
                            ExceptionLogger.LogException(ex)
                        End Try

                        ' Dispose of resources
                        .CleanUp()
                    End With
                    ComplexTypesHelper = Nothing
                End If

                ' Raised for every company whatever its result, with that company's name as sender
                ' and the shared args.
                RaiseEvent CompletedStage(m_SelectedPMCompanyNames(i), m_eventArgs)

                ' Unique processing at end for conversion of this company
                If Not (CurrentResult) Then
                    ' Only assumption is that 0 was returned. This aborts current conversion of company
                    ' so as not to get sub flow messages and proceed to next company in conversion
                    m_DataConversionLayer.DeleteIPPDatabase(IPPCompanyNumber, IPPDBLocationStore)
                    ' Reached only when CurrentResult is False. The new IPP database at the saved
                    ' location is deleted, then its company entry is removed, after listeners have
                    ' already received CompletedStage for it.
                    m_DataConversionLayer.RemoveIPPCompanyEntry(IPPCompanyNumber)
                End If
            Next
        Else
            ' With no selected companies, ProcessComplete is raised here with sender "PM0000" and
            ' ConversionResult False, and again after the If with this instance as sender.
            m_eventArgs.ConversionResult = False
            RaiseEvent ProcessComplete("PM0000", m_eventArgs)
            Application.DoEvents()
        End If

        ' Raised once after all companies; its ConversionResult is whatever the last company's
        ' stages left.
        RaiseEvent ProcessComplete(Me, m_eventArgs)

        Application.DoEvents()

        Return m_stages
    End Function

    ''' <summary>
    ''' After this call the service field is Nothing, so Convert and the other service calls cannot
    ''' run again on this instance.
    ''' </summary>
    Public Sub CleanUp()
        If Not (m_DataConversionLayer Is Nothing) Then
            m_DataConversionLayer.CleanUp()
        End If
        m_DataConversionLayer = Nothing
        If Not (m_SelectedPMCompanies Is Nothing) Then
            m_SelectedPMCompanies.Clear()
        End If
        If Not (m_SelectedIPPCompanies Is Nothing) Then
            m_SelectedIPPCompanies.Clear()
        End If
    End Sub

    Private Sub ProcessStartedBusiness(ByVal sender As Object, ByVal e As ConversionEventArgs)
        m_ConversionStarted = True
    End Sub

    Private Sub CompletedStageBusiness(ByVal sender As Object, ByVal e As ConversionEventArgs)
        ' Adds the stage-table size once per company, 23 with the table from SetUpStages, so after
        ' two companies m_CurrentStage is 46. If m_stages is still Nothing, this line throws.
        m_CurrentStage = m_CurrentStage + m_stages.Count
    End Sub

    Private Sub ProcessCompleteBusiness(ByVal sender As Object, ByVal e As ConversionEventArgs)
        m_ConversionFinished = True
    End Sub

    Private Sub ProcessCompaniesSelected(ByVal sender As Object, ByVal e As ConversionEventArgs)
        ' Reads the list size directly rather than the sender, although Convert also sets the
        ' sender to that count.
        m_SelectedCompanyCount = m_SelectedPMCompanies.Count
    End Sub

    Private Sub TypesCompletedStage(ByVal sender As Object, ByVal e As ConversionEventArgs)
        ' Counts stage events across all companies and is never reset, then forwards the helper's
        ' own sender and args unchanged.
        m_TypeStagesCompleted += 1

        RaiseEvent TypeStageComplete(sender, e)
    End Sub

    ''' <summary>
    ''' Creates a new table on each call, mapping stage keys to display text. A Hashtable does not
    ''' keep insertion order, so enumerating it does not list the stages in this order, and a
    ''' repeated key would make Add throw.
    ''' </summary>
    Private Sub SetUpStages()
        m_stages = New Hashtable
        m_stages.Add("Initialise", "Initialise Blank Database")
        m_stages.Add("Simple Types1", "Create New Earnie Company")
        m_stages.Add("Simple Types2", "Add New Earnie Company")
        m_stages.Add("Simple Types3", "Get PAYE-Master Company Simple Types")
        m_stages.Add("Simple Types4", "Get PAYE-Master Employee Simple Types")
        m_stages.Add("Simple Types5", "Add Earnie Company Simple Types")
        m_stages.Add("Simple Types6", "Add Earnie Employee Simple Types")
        m_stages.Add("Complex Types1", "Add Other Details Complex Types")
        m_stages.Add("Complex Types2", "Add Earnie Banks Complex Types")
        m_stages.Add("Complex Types3", "Add Salary And Rates Complex Types")
        m_stages.Add("Complex Types4", "Write Attachments")
        m_stages.Add("Complex Types5", "Write Employee Table Complex Types")
        m_stages.Add("Complex Types6", "Write Employee Payments Table Complex Types")
        m_stages.Add("Complex Types7", "Write NIAdjustments Table Complex Types")
        m_stages.Add("Complex Types8", "Write Company Complex Types")
        m_stages.Add("Complex Types9", "Write Previous Gross Complex Types")
        m_stages.Add("Complex Types10", "Add Qualifying Patterns Complex Types")
        m_stages.Add("Complex Types11", "Create Payment / Deductions Complex Types")
        m_stages.Add("Complex Types12", "Write Statutory Payments Complex Types")
        m_stages.Add("Complex Types13", "Dummy1")
        m_stages.Add("Complex Types14", "Dummy2")
        m_stages.Add("Complex Types15", "Dummy3")
        m_stages.Add("Complex Types16", "Dummy4")

    End Sub

    ''' <summary>
    ''' Asks the service for the highest existing company number and adds one, so a LASTCOMPANY of
    ''' 41 gives 42. A failed query, an empty result or an unconvertible value is logged and gives
    ''' 0.
    ''' </summary>
    Private Function GetNextIPPCompany() As Integer

        Dim CompanyID As Integer = 0

        With m_DataConversionLayer
            ' Get the last company entry and increment it
            Try
                .InputData.DataRequirement = "LASTCOMPANY"
                .ProcessData()
            Catch ex As Exception
                ExceptionLogger.LogException(ex)
            End Try

            Try
                If (.OutputData.DataTable IsNot Nothing) AndAlso (.OutputData.DataTable.Rows.Count > 0) Then
                    CompanyID = CInt(.OutputData.DataTable.Rows(0)("LASTCOMPANY")) + 1
                End If

            Catch ex As Exception
                ExceptionLogger.LogException(ex)
            End Try
        End With

        Return CompanyID
    End Function

    ''' <summary>
    ''' Builds fresh lists, so nothing from an earlier run remains. When the service returns no
    ''' table, both lists stay empty and Convert takes its no-company branch.
    ''' </summary>
    Private Sub GetSelectCompanies()
        m_SelectedPMCompanies = New ArrayList
        m_SelectedPMCompanyNames = New ArrayList

        With m_DataConversionLayer
            ' Get the companies selected for conversion
            Try
                .InputData.DataRequirement = "SELECTEDCOMPANIES"
                .ProcessData()
            Catch ex As Exception
                ExceptionLogger.LogException(ex)
            End Try

            Try
                Dim SelCompany As DataRow
                m_SelectedPMCompanies.Clear()
                If (.OutputData.DataTable IsNot Nothing) Then
                    For Each SelCompany In .OutputData.DataTable.Rows
                        ' A missing column throws here and is logged, leaving the lists with only
                        ' the rows read before it.
                        m_SelectedPMCompanies.Add(SelCompany("ID").ToString())
                        m_SelectedPMCompanyNames.Add(SelCompany("CompanyName").ToString)
                    Next
                End If

            Catch ex As Exception
                ExceptionLogger.LogException(ex)
            End Try
        End With
    End Sub

    '**********************************
    'Creates a new Table with a single character field
    '**********************************
    Private Function CreateNewTable(ByVal tableName As String, ByVal FieldName As String, ByVal FieldType As Integer, ByVal FieldLen As Integer) As Boolean

        With m_DataConversionLayer
            Try
                .InputData.DataRequirement = "CREATETABLE"
                .ProcessData()
            Catch ex As Exception
                ExceptionLogger.LogException(ex)
            End Try

        End With
    End Function

    '**********************************
    'Clears the conversion status flags for a company so that it may start again
    '**********************************
    Private Sub ClearConversionStatuses()

        With m_DataConversionLayer
            Try
                .InputData.DataRequirement = "ClearConversionStatuses"
                .ProcessData()
            Catch ex As Exception
                ExceptionLogger.LogException(ex)
            End Try

        End With
    End Sub
#End Region

#Region " Dispose "

    Public Sub Dispose() Implements IDisposable.Dispose
        CleanUp()
        Finalize()
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
