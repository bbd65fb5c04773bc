Namespace FoodRuleController.Interface.BusinessEntities

    ''' <summary>A food category (e.g. 02 milk), in force from EffectiveDt to EndDt.</summary>
    Public Class cFoodCategoryReadOnly

        Public Property ID() As Guid
        Public Property CategoryNr() As Byte
        Public Property Name() As String

        ''' <summary>The short name the card reader and the receipt show.</summary>
        Public Property ShortName() As String

        ''' <summary>The product code the category's products share.</summary>
        Public Property ProductCode() As String

        Public Property EffectiveDt() As DateTimeOffset
        Public Property EndDt() As DateTimeOffset

        ''' <summary>The number and name as a list shows them, e.g. "02 - Milk".</summary>
        Public ReadOnly Property CategoryDisplayNumberAndName() As String
            Get
                Return CategoryNr.ToString("00") & " - " & Name
            End Get
        End Property
    End Class

End Namespace
