Namespace CodeController.Interface.BusinessEntities

    ''' <summary>One code of a code table.</summary>
    Public Class cCode

        ''' <summary>
        ''' The value the code has outside the system: on the card, from the EBT host, or as the
        ''' value a list of codes gives back.
        ''' </summary>
        Public Property AssignedCd() As String

        ''' <summary>The code itself.</summary>
        Public Property Cd() As String

        ''' <summary>The code's description.</summary>
        Public Property LongDc() As String
    End Class

End Namespace
