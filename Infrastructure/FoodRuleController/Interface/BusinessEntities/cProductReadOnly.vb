Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace FoodRuleController.Interface.BusinessEntities

    ''' <summary>
    ''' A product: a subcategory of a food category (e.g. 02 001 whole milk), in force from
    ''' EffectiveDt to EndDt, with its containers.
    ''' </summary>
    Public Class cProductReadOnly

        Public Property ID() As Guid

        ''' <summary>The ID of its food category.</summary>
        Public Property FC_ID() As Guid

        ''' <summary>The number of its food category.</summary>
        Public Property CategoryNr() As Byte

        Public Property SubCategoryNr() As Short
        Public Property Name() As String

        ''' <summary>The short name the card reader and the receipt show.</summary>
        Public Property ShortName() As String

        ''' <summary>The product code of its food category.</summary>
        Public Property ProductCode() As String

        Public Property EffectiveDt() As DateTimeOffset
        Public Property EndDt() As DateTimeOffset

        Public Property cProdContainerReadOnlyList() As New ClientList(Of cProdContainerReadOnly)

        ''' <summary>
        ''' The subcategory number and name as a list shows them, e.g. "001 - Whole milk"; empty
        ''' for the blank entry (empty ID) at the top of a list.
        ''' </summary>
        Public ReadOnly Property SubCategoryDisplayNumberAndName() As String
            Get
                If ID = Guid.Empty Then
                    Return String.Empty
                End If
                Return SubCategoryNr.ToString("000") & " - " & Name
            End Get
        End Property
    End Class

End Namespace
