''' <summary>
''' Class to hold information about an adjustment that we are about to create in the company
''' </summary>
Public Class CompanyAdjustment
    ''' <summary>
    ''' Starts every adjustment with an empty employee list, so CreateAdjustment and
    ''' AddCompanyAdjustment can call EmployeesHaving.Add without a null check.
    ''' </summary>
    Public Sub New()
        _EmployeesHaving = New List(Of Integer)
    End Sub

    Private _AdjustmentNo As Integer
    Private _Description As String
    Private _Category As IPPEnums.eAdjCategory
    Private _Type As IPPEnums.eAdjType
    Private _SubClassification As IPPEnums.eAdjPayDedSubClassification
    ''' <summary>
    ''' Holds employee numbers in the order they were added; nothing checks for repeats, so the same
    ''' employee added twice appears twice.
    ''' </summary>
    Private _EmployeesHaving As List(Of Integer)

    Public Property EmployeesHaving() As List(Of Integer)
        Get
            Return _EmployeesHaving
        End Get
        Set(ByVal value As List(Of Integer))
            _EmployeesHaving = value
        End Set
    End Property

    Public Property AdjustmentNo() As Integer
        Get
            Return _AdjustmentNo
        End Get
        Set(ByVal Value As Integer)
            _AdjustmentNo = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal Value As String)
            _Description = Value
        End Set
    End Property

    Public Property Category() As IPPEnums.eAdjCategory
        Get
            Return _Category
        End Get
        Set(ByVal Value As IPPEnums.eAdjCategory)
            _Category = Value
        End Set
    End Property

    Public Property Type() As IPPEnums.eAdjType
        Get
            Return _Type
        End Get
        Set(ByVal Value As IPPEnums.eAdjType)
            _Type = Value
        End Set
    End Property

    Public Property SubClassification() As IPPEnums.eAdjPayDedSubClassification
        Get
            Return _SubClassification
        End Get
        Set(ByVal Value As IPPEnums.eAdjPayDedSubClassification)
            _SubClassification = Value
        End Set
    End Property
End Class

''' <summary>
''' Keyed collection of adjustments, one per pair of sub-classification and category, each key built
''' from the two enum values as integers joined by a comma; adding a second item with an existing
''' key throws.
''' </summary>
Public Class CompanyAdjustments
    Inherits System.Collections.ObjectModel.KeyedCollection(Of String, CompanyAdjustment)

    ''' <summary>
    ''' Builds the same "subclassification,category" text as GetKeyForItem, so callers can look up a
    ''' known adjustment by name instead of rebuilding the key; every shared key property here must
    ''' stay in step with that format.
    ''' </summary>
    Public Shared ReadOnly Property TaxablePenDeathBenefitKey() As String
        Get
            Return CInt(IPPEnums.eAdjPayDedSubClassification.epdtPensionDeathBenefit) & "," _
                & CInt(IPPEnums.eAdjCategory.eacPensionDeathBenefitTaxable)
        End Get
    End Property

    Public Shared ReadOnly Property NonTaxablePenDeathBenefitKey() As String
        Get
            Return CInt(IPPEnums.eAdjPayDedSubClassification.epdtPensionDeathBenefit) & "," _
                & CInt(IPPEnums.eAdjCategory.eacPensionDeathBenefitNonTaxable)
        End Get
    End Property

    Public Shared ReadOnly Property TaxableFlexAccessingPensionRightsKey() As String
        Get
            Return CInt(IPPEnums.eAdjPayDedSubClassification.epdtFlexAccessingPensionRights) & "," _
                & CInt(IPPEnums.eAdjCategory.eacFlexiblePensionRightsTaxable)
        End Get
    End Property

    Public Shared ReadOnly Property NonTaxableFlexAccessingPensionRightsKey() As String
        Get
            Return CInt(IPPEnums.eAdjPayDedSubClassification.epdtFlexAccessingPensionRights) & "," _
                & CInt(IPPEnums.eAdjCategory.eacFlexiblePensionRightsNonTaxable)
        End Get
    End Property

    Public Shared ReadOnly Property TaxableSeriousIllHealthLumpSumKey() As String
        Get
            Return CInt(IPPEnums.eAdjPayDedSubClassification.epdtSeriousIllHealthLumpSum) & "," _
                & CInt(IPPEnums.eAdjCategory.eacIllHealthTaxable)
        End Get
    End Property

    Public Shared ReadOnly Property NonTaxableSeriousIllHealthLumpSumKey() As String
        Get
            Return CInt(IPPEnums.eAdjPayDedSubClassification.epdtSeriousIllHealthLumpSum) & "," _
                & CInt(IPPEnums.eAdjCategory.eacIllHealthNonTaxable)
        End Get
    End Property

    ''' <summary>
    ''' Derives each item's key from its own SubClassification and Category, so changing either
    ''' after the item is added leaves the item under its old key; any change to this format must
    ''' also be made in the shared key properties and in AddCompanyAdjustment.
    ''' </summary>
    Protected Overrides Function GetKeyForItem(ByVal item As CompanyAdjustment) As String
        Return CInt(item.SubClassification) & "," & CInt(item.Category)
    End Function

End Class


''' <summary>
''' Collects one company adjustment per sub-classification and taxable state, and records which
''' employees have each one.
''' </summary>
Public Class ConvertedAdjustments

    Public Sub New()
        _CompanyAdjustments = New CompanyAdjustments
    End Sub

    Private _CompanyAdjustments As CompanyAdjustments

    ''' <summary>
    ''' Replacing the collection through this setter discards every adjustment gathered so far.
    ''' </summary>
    Public Property CompanyAdjustments() As CompanyAdjustments
        Get
            Return _CompanyAdjustments
        End Get
        Set(ByVal Value As CompanyAdjustments)
            _CompanyAdjustments = Value
        End Set
    End Property

    ''' <summary>
    ''' Maps the sub-classification and taxable flag to a category, then either adds the employee to
    ''' the adjustment already under that key or creates a new adjustment for it.
    ''' </summary>
    Public Sub AddCompanyAdjustment(ByVal subclassification As IPPEnums.eAdjPayDedSubClassification,
                                    ByVal taxable As Boolean, ByVal employeeNo As Integer)

        ' Left at the enum's zero value when no case below assigns it, so an unmatched
        ' sub-classification is keyed as "n,0".
        Dim category As IPPEnums.eAdjCategory

        Try
            If taxable Then
                Select Case subclassification
                    Case IPPEnums.eAdjPayDedSubClassification.epdtPensionDeathBenefit
                        category = IPPEnums.eAdjCategory.eacPensionDeathBenefitTaxable

                    Case IPPEnums.eAdjPayDedSubClassification.epdtFlexAccessingPensionRights
                        category = IPPEnums.eAdjCategory.eacFlexiblePensionRightsTaxable

                    ' Termination and student loan refund match a case with no body, so their
                    ' category stays at zero rather than falling through to another case.
                    Case IPPEnums.eAdjPayDedSubClassification.epdtTermination, _
                         IPPEnums.eAdjPayDedSubClassification.epdtStudentLoanRefund

                    Case IPPEnums.eAdjPayDedSubClassification.epdtSeriousIllHealthLumpSum
                        category = IPPEnums.eAdjCategory.eacIllHealthTaxable

                End Select
            Else
                ' Only three sub-classifications get a non-taxable category; any other keeps
                ' category zero.
                Select Case subclassification
                    Case IPPEnums.eAdjPayDedSubClassification.epdtPensionDeathBenefit
                        category = IPPEnums.eAdjCategory.eacPensionDeathBenefitNonTaxable

                    Case IPPEnums.eAdjPayDedSubClassification.epdtFlexAccessingPensionRights
                        category = IPPEnums.eAdjCategory.eacFlexiblePensionRightsNonTaxable

                    Case IPPEnums.eAdjPayDedSubClassification.epdtSeriousIllHealthLumpSum
                        category = IPPEnums.eAdjCategory.eacIllHealthNonTaxable

                End Select
            End If

            ' Groups employees by key: with taxable pension death benefit for employee 5 and then
            ' employee 9, the first call creates the adjustment and the second only appends 9,
            ' giving one adjustment with employees {5, 9}.
            If _CompanyAdjustments.Contains(CInt(subclassification) & "," & CInt(category)) Then
                _CompanyAdjustments(CInt(subclassification) & "," & CInt(category)).EmployeesHaving.Add(employeeNo)
            Else
                CreateAdjustment(subclassification, category, employeeNo, taxable)
            End If
        Catch ex As Exception
            ' Any failure is logged and swallowed, so the caller gets no sign that the employee
            ' was not recorded.
            Brarozo.App.Conversion.ExceptionHandler.ExceptionLogger.LogException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Creates an adjustment object
    ''' </summary>
    Private Sub CreateAdjustment(ByVal subclassification As IPPEnums.eAdjPayDedSubClassification,
                                 ByVal category As IPPEnums.eAdjCategory, ByVal employeeNo As Integer,
                                 ByVal taxable As Boolean)
        Try
            ' Called only when no adjustment exists yet for this key, so the Add at the end of
            ' this method does not meet a duplicate key from that path.
            Dim NewAdjustment As New CompanyAdjustment

            ' Every adjustment built here is a payment, whatever its sub-classification.
            NewAdjustment.Type = IPPEnums.eAdjType.eatPayment
            NewAdjustment.SubClassification = subclassification
            NewAdjustment.Category = category
            NewAdjustment.EmployeesHaving.Add(employeeNo)

            ' Each base description ends in a space, and the suffix below starts with one, so
            ' taxable pension death benefit becomes "P. Death Benefit  Tax" with two spaces.
            Select Case subclassification
                Case IPPEnums.eAdjPayDedSubClassification.epdtPensionDeathBenefit
                    NewAdjustment.Description = "P. Death Benefit "
                Case IPPEnums.eAdjPayDedSubClassification.epdtFlexAccessingPensionRights
                    NewAdjustment.Description = "F.A. Pension "
                Case IPPEnums.eAdjPayDedSubClassification.epdtSeriousIllHealthLumpSum
                    NewAdjustment.Description = "Ill Health Lump Sum "
                Case Else
                    ' VB string concatenation treats Nothing as empty, so an unlisted
                    ' sub-classification ends up described as just " Tax" or " N/T".
                    NewAdjustment.Description = Nothing
            End Select

            If taxable Then
                NewAdjustment.Description &= " Tax"
            Else
                NewAdjustment.Description &= " N/T"
            End If

            ' The collection takes the key from GetKeyForItem, so the new adjustment is found by
            ' the Contains check on later calls.
            _CompanyAdjustments.Add(NewAdjustment)

        Catch ex As Exception
            ' Logs and swallows the error, so a failed creation leaves no adjustment for this key
            ' and the next call for it tries to create one again.
            Brarozo.App.Conversion.ExceptionHandler.ExceptionLogger.LogException(ex)
        End Try
    End Sub

End Class
