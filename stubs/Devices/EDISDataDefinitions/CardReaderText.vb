' Stand-in for the card reader library's data definitions (EDISDataDefinitions): a text the
' reader shows.
Namespace EDISDataDefinitions

    ''' <summary>A text the card reader shows, by type and language.</summary>
    Public Class CardReaderText

        Public Property type As String
        Public Property language As String
        Public Property readerMsg As String

    End Class

End Namespace
