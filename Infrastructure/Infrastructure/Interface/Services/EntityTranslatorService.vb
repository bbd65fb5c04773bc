Namespace Infrastructure.Interface.Services

    ''' <summary>
    ''' The entity translator service: keeps the registered translators and hands each
    ''' translation to the first one that can translate between the two types.
    ''' </summary>
    Public Class EntityTranslatorService
        Implements IEntityTranslatorService

        Private _translators As New List(Of IEntityTranslator)

        Public Sub RegisterEntityTranslator(ByVal translator As IEntityTranslator) Implements IEntityTranslatorService.RegisterEntityTranslator
            _translators.Add(translator)
        End Sub

        Public Function Translate(Of TTarget)(ByVal source As Object) As TTarget Implements IEntityTranslatorService.Translate
            Dim translator As IEntityTranslator = _translators.FirstOrDefault(Function(t) t.CanTranslate(GetType(TTarget), source.GetType()))
            If translator Is Nothing Then
                Throw New InvalidOperationException("No entity translator from " & source.GetType().FullName & " to " & GetType(TTarget).FullName & " is registered.")
            End If
            Return CType(translator.Translate(Me, GetType(TTarget), source), TTarget)
        End Function

    End Class

End Namespace
