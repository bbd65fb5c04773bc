' Stand-in for the card reader library's data definitions (EDISDataDefinitions): the error the
' library raises for benefits that do not fit a card's food structure.
Namespace EDISDataDefinitions

    ''' <summary>
    ''' Raised when a benefit period does not fit the food structure of a card: its item codes and
    ''' units differ in number, or an item code is not a number of up to 5 digits.
    ''' </summary>
    Public Class FoodStructureException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

    End Class

End Namespace
