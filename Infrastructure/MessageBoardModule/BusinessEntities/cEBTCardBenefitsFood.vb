Namespace MessageBoardModule.BusinessEntities

    ''' <summary>A food and its balance in a benefit period shown on the benefits board.</summary>
    Public Class cEBTCardBenefitsFood

        Public Property CategoryName As String
        Public Property CategoryNr As Integer
        Public Property Quantity As Decimal
        Public Property SubCategoryName As String
        Public Property SubCategoryNr As Integer

    End Class

End Namespace
