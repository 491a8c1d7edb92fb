Public Module IPPEnums
#Region "Pension"
    Public Enum WPRContPensionType
        enmMainNormal = 1
        enmMainPPP = 2
        enmMainSS = 3
        enmAVC = 4
        enmFSAVC = 5
        enmStakeholder = 6 '(post r31)
        enmAutoEnrolNormal = 7 '(Post 4.1.4 r34)
        enmAutoEnrolStakeholder = 8 '(Post 4.1.4 r34)
        enmAutoEnrolSalarySacrifice = 9 '(Post 4.21.3 r62)
    End Enum
#End Region
    Public Enum eAdjType
        eatPayment = 0
        eatDeduction = 1
        eatDeductionIgnoredInAOECalc = 2 ' and cannot be used for contra calcs Used for pensions as these are calculated and the standard subtract deductions routine cannot be used (pension routine r49).
        eatDeductionPlusInterest = 3 'AEOG Interest - Earnie 4.1.3.
    End Enum

    Public Enum eAdjPayDedSubClassification
        epdtPayment = 0
        epdtDeduction = 1
        epdtSSPContra = 2
        epdtNetToGross = 3 '//net-to-gross subtype
        epdtLoan = 4
        epdtDisplayItemPayment = 5 'Display only payment - Post 4.2.1
        epdtDisplayItemDeduction = 6   '//Date: 13/04/2016    Version: 7065    CR000523 - Pensions Flex. Post 4.2.5
        epdtFlexAccessingPensionRights = 7 '//Date: 27/04/2016    Version: 7072    CR000555 - Flexible Pension Drawdown. Post 4.2.5
        epdtPensionDeathBenefit = 8 '//Date: 21/04/2016    Version: 7074    CR000541 - Pensions Death Benefits. Post 4.2.5
        epdtStudentLoanRefund = 9 '//Date: 22/06/2016    Version: 7130    CR000582 - Student Loan Refunds. Post 4.2.5
        epdtTermination = 10 '//Date: 22/06/2016    Version: 7131    CR000648 - Termination Payments. Post 4.2.5
        epdtSeriousIllHealthLumpSum = 11 '//Date: 22/06/2016    Version: 7132    CR000581 - Ill-Health Retirement. Post 4.2.5
    End Enum

    Public Enum eAdjCalcBasis
        eabOnActualValue = 0
        eabPercentageHierarchical = 1
        eabPercentageOfSpecified = 2
        eabDisplayOnlyRatePerUnit = 3
        eabBasedOnPreviousDisplayedRateous = 4
        eabSSPContra = 5 '  //needs to be dealt with as a special type
        eabValueTimesPeriodsPaid = 6
        eabValueTimesSpecifiedRate = 7 '  //default is to copy specified value into run item
        eabProgrammable = 8
    End Enum

    Public Enum eAdjCategory

        eacApplyBeforeTaxAndNICalc = 0
        eacApplyBeforeTaxCalcOnly = 1
        eacApplyBeforeNICalcOnly = 2
        eacApplyAfterTaxAndNICalc = 3
        eacDisplayOnly = 4
        eacPayAdvance = 5 '  '/* NI25256*/
        eacNIablePaymentInKind = 6
        eacTaxablePaymentInKind = 7
        eacCommunityChargeAOEEnglandWales = 8
        eacCommunityChargeAOEEnglandWales1998 = 9
        eacCommunityChargeAOEScotland = 10
        eacLinkedToPreviousItem = 11 'only allowed for eatDeductionPlusInterest(3)
        eacNetToGross = 12
        eacBothPaymentInKind = 13
        eacAoEFine = 14
        eacCommunityChargeAOEEnglandWales2007 = 15
        eacTeachersPension = 16
        eacNetToGrossSingle = 17
        eacDirectEarningsAttachment = 18
        eacDirectEarningsAttachmentValue = 19
        eacLGPSEnglandWales = 20
        eacLGPSScotland = 21
        eacFlexiblePensionRightsTaxable = 22 '  '//Date: 07/04/2016    Version: 7052    CR000521 - Pensions Flexibility. Post 4.2.5.
        eacFlexiblePensionRightsNonTaxable = 23 '  '//Date: 07/04/2016    Version: 7053    CR000521 - Pensions Flexibility. Post 4.2.5.
        eacPensionDeathBenefitTaxable = 24 '  '//Date: 21/04/2016    Version: 7074    CR000541 - Pensions Death Benefits. Post 4.2.5.
        eacPensionDeathBenefitNonTaxable = 25 '  '//Date: 21/04/2016    Version: 7074    CR000541 - Pensions Death Benefits. Post 4.2.5.
        eacDirectEarningsAttachmentHighRate = 26 '  '//Date: 22/03/2016    Version: 7032    CR000587 - AEOG Rate Change and Cap TBC. Post 4.2.5.
        eacStudentLoanRefund = 27 '  '//Date: 22/06/2016    Version: 7130    CR000582 - Student Loan Refunds. Post 4.2.5.
        eacTeachersPensionER = 28 '  //TP ER Contribution
        eacTermination = 29  '  //Date: 22/06/2016    Version: 7131    CR000648 - Termination Payments. Post 4.2.5.
        eacIllHealthTaxable = 30 '  //Date: 22/06/2016    Version: 7132    CR000581 - Ill-Health Retirement. Post 4.2.5.
        eacIllHealthNonTaxable = 31 '  //Date: 22/06/2016    Version: 7132    CR000581 - Ill-Health Retirement. Post 4.2.5.

    End Enum
    Public Enum ePensionType
        eptPersonal = 0
        eptNormal = 1
        eptCOMP = 2
        eptAVC = 3
        eptFSAVC = 4
        eptSalarySacrifice = 5
        eptAutoEnrolment = 6
        eptAutoEnrolmentSS = 7
        eptAutoEnrolmentPersonal = 8 '//Date: 07/11/2012    Version: 4030 # Defect 8404  - New Type Added To Dependant
        eptSSNISaving = 9 '//Date: 30/10/2013    Version: 5064    CR000162 - Storing NI Saving for Secondary Pensions.
    End Enum
    Public Enum ePensionContributor
        epmEmployee = 1
        epmEmployer = 2
    End Enum
    Public Enum ePOSTPONE_TYPE
        eptNone = 0
        eptPRPStartDate = 1
        eptEmpStartDate = 2
        eptEmpBirthday = 3 ' 'can't use this as this would postpone until the next processing run: use BirthdayNext(1)
        eptCompStagingDate = 4
        eptEmpPostponeDate = 5
    End Enum
    Public Enum ePENSION_FILETYPES

        pftNONE = -1
        pftNEST = 1
        prftAEGON = 2
        prftAVIVA = 3
        prftFRIENDSLIFE = 5
        prftNOWPENSIONS = 6
        prftPEOPLESPENSION = 7
        prftSCOTTISHWIDOWS = 8
        prftSTANDARDLIFE = 9
        prftROYALLONDON = 10
        prftISLPENCOMMS = 11

    End Enum
End Module
