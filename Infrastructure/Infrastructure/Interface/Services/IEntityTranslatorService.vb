Namespace Infrastructure.Interface.Services

    ''' <summary>
    ''' Translates entities from one type into another (e.g. client business entities into the
    ''' entities of a server service) through the entity translators registered with it.
    ''' </summary>
    Public Interface IEntityTranslatorService

        ''' <summary>Adds a translator to the ones the service uses.</summary>
        Sub RegisterEntityTranslator(ByVal translator As IEntityTranslator)

        ''' <summary>Translates source into a TTarget with the translator registered for the two types.</summary>
        Function Translate(Of TTarget)(ByVal source As Object) As TTarget

    End Interface

End Namespace
