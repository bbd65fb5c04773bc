Namespace EBTHostController.Interface.BusinessEntities.Xerox

    ''' <summary>A household's EBT account (EBA) at the Xerox host.</summary>
    Public Class cHousehold

        ''' <summary>The economic unit number.</summary>
        Public Property HouseholdID As String
        Public Property HouseholdStatusCode As String
        ''' <summary>"H" household, "C" investigator family.</summary>
        Public Property HouseholdTypeCode As String
        Public Property HeadOfHouseholdPerson As cHeadOfHouseholdPerson
        Public Property HouseholdMailingAddress As cMailingAddress

    End Class

End Namespace
