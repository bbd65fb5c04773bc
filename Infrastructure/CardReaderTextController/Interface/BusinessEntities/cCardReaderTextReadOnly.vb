Namespace CardReaderTextController.Interface.BusinessEntities

    ''' <summary>
    ''' A text for the card reader's display, in one language: the reader shows its four lines,
    ''' the status bar shows them joined.
    ''' </summary>
    Public Class cCardReaderTextReadOnly

        ''' <summary>The name the text is looked up by, e.g. "Insert_Card".</summary>
        Public Property DisplayText() As String

        Public Property LineOneText() As String
        Public Property LineTwoText() As String
        Public Property LineThreeText() As String
        Public Property LineFourText() As String

        ''' <summary>The language of the lines, e.g. "ENGL".</summary>
        Public Property OutputLanguageCd() As String

        ''' <summary>The reader's message type the text is shown for.</summary>
        Public Property Type() As String
    End Class

End Namespace
