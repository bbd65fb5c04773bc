Namespace Infrastructure.Control

    ''' <summary>
    ''' What a field accepts from the keyboard.
    ''' </summary>
    Public Enum AcceptedType
        ''' <summary>Any character.</summary>
        Character = 0
        ''' <summary>A number: digits and one decimal separator, with a leading minus sign when the
        ''' field can be negative.</summary>
        Number = 1
    End Enum

End Namespace
