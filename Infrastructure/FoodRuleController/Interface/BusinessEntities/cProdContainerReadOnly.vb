Namespace FoodRuleController.Interface.BusinessEntities

    ''' <summary>A container a product comes in, with its product's category and subcategory.</summary>
    Public Class cProdContainerReadOnly

        Public Property ID() As Guid

        ''' <summary>The ID of its product (ProdID holds the same).</summary>
        Public Property Prod_ID() As Guid

        ''' <summary>The ID of its product (Prod_ID holds the same).</summary>
        Public Property ProdID() As Guid

        ''' <summary>The ID of its product's food category.</summary>
        Public Property FoodCategoryID() As Guid

        ''' <summary>The number of its product's food category.</summary>
        Public Property Category() As Short

        ''' <summary>The subcategory number of its product.</summary>
        Public Property SubCategory() As Short

        ''' <summary>Its size code: the AssignedCd of a code in the unit of measure table.</summary>
        Public Property ContainerSizeCd() As String

        ''' <summary>Its package unit: the Cd of a code in the package unit of measure table.</summary>
        Public Property PackageUnitOfMeasureCd() As String
    End Class

End Namespace
