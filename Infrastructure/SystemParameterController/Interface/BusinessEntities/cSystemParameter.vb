Namespace SystemParameterController.Interface.BusinessEntities

    ''' <summary>A system parameter: a named setting with a text value, an integer value or both.</summary>
    Public Class cSystemParameter

        ''' <summary>The parameter's name, e.g. "EBT.EBTDeliveryHost".</summary>
        Public Property Name() As String

        Public Property CharacterValue() As String
        Public Property IntegerValue() As Integer?
    End Class

End Namespace
