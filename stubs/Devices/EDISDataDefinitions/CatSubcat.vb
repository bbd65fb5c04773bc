' Stand-in for the card reader library's data definitions (EDISDataDefinitions): a food
' category and subcategory the reader names.
Namespace EDISDataDefinitions

    ''' <summary>A food category and subcategory with their names and unit of measure.</summary>
    Public Class CatSubcat

        Public Property Cat As String
        Public Property CatDesc As String
        Public Property SubCat As String
        Public Property SubCatDesc As String
        Public Property UofM As String

    End Class

End Namespace
