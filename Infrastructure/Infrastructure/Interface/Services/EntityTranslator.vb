Namespace Infrastructure.Interface.Services

    ''' <summary>
    ''' Base of a translator that turns a TSource into a TTarget.
    ''' </summary>
    Public MustInherit Class EntityTranslator(Of TSource, TTarget)
        Implements IEntityTranslator

        Public Function CanTranslate(ByVal targetType As Type, ByVal sourceType As Type) As Boolean Implements IEntityTranslator.CanTranslate
            Return targetType Is GetType(TTarget) AndAlso GetType(TSource).IsAssignableFrom(sourceType)
        End Function

        Public Function Translate(ByVal service As IEntityTranslatorService, ByVal targetType As Type, ByVal source As Object) As Object Implements IEntityTranslator.Translate
            Return Translate(service, CType(source, TSource))
        End Function

        ''' <summary>Builds the TTarget holding the values of source.</summary>
        Protected MustOverride Function Translate(ByVal service As IEntityTranslatorService, ByVal source As TSource) As TTarget

    End Class

End Namespace
