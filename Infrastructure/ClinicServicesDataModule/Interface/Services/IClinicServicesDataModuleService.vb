Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace ClinicServicesDataModule.Interface.Services

    ''' <summary>
    ''' The clinic services data: loads benefit families and EBT cards into its datasets and
    ''' saves them.
    ''' </summary>
    Public Interface IClinicServicesDataModuleService

        ''' <summary>The loaded benefit family (the first of BenefitFamilyDatasetEntity).</summary>
        ReadOnly Property BenefitFamily As cBenefitFamily

        ''' <summary>The benefit families loaded by GetBenefitFamily or GetBenefitFamilyForCardActivities.</summary>
        ReadOnly Property BenefitFamilyDatasetEntity As cBenefitFamilyDatasetEntity

        ''' <summary>The cards loaded by GetEBTCardByCardNumber.</summary>
        ReadOnly Property EBTCardDataSetEntity As cEBTCardDataSetEntity

        ''' <summary>The food items of food instruments.</summary>
        ReadOnly Property FIFoodItems As ClientList(Of cFIFoodItem)

        ''' <summary>Cards this module has set up, replaced or given a new transaction, kept for saving.</summary>
        Property NewEBTCardDataSetEntity As cEBTCardDataSetEntity

        ''' <summary>Empties the loaded benefit families.</summary>
        Sub ClearBenefitFamilyDataset()

        ''' <summary>Loads the benefit family with the given ID.</summary>
        Sub GetBenefitFamily(ByVal benefitFamilyID As Guid)

        ''' <summary>Loads the benefit family with the given family number (FFFamilyID).</summary>
        Sub GetBenefitFamilyForCardActivities(ByVal familyID As Long)

        ''' <summary>The ID of the clinic of the income family with the given economic unit number.</summary>
        Function GetClinicIdByEconmicUnitNumber(ByVal economicUnitNr As Long) As Guid

        ''' <summary>Loads the card with the given number.</summary>
        Sub GetEBTCardByCardNumber(ByVal cardNumber As Decimal)

        ''' <summary>Saves the loaded benefit family.</summary>
        Sub SaveBenefitFamily()

        ''' <summary>Saves the loaded and new cards.</summary>
        Sub SaveEBTCard()

    End Interface

End Namespace
