Namespace Infrastructure.Interface.Services

    ''' <summary>
    ''' Translates objects of one entity type into another; registered with the
    ''' IEntityTranslatorService.
    ''' </summary>
    Public Interface IEntityTranslator

        ''' <summary>Whether the translator turns a sourceType into a targetType.</summary>
        Function CanTranslate(ByVal targetType As Type, ByVal sourceType As Type) As Boolean

        ''' <summary>
        ''' Translates source into a targetType; the service translates the entities nested in it.
        ''' </summary>
        Function Translate(ByVal service As IEntityTranslatorService, ByVal targetType As Type, ByVal source As Object) As Object

    End Interface

End Namespace
