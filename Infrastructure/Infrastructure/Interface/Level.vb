Namespace Infrastructure.Interface

    ''' <summary>The level of a user's permission on a unit.</summary>
    Public Enum Level
        ''' <summary>No permission.</summary>
        None = 0
        ''' <summary>Local agency level.</summary>
        Level2 = 2
        ''' <summary>State level (e.g. a human services worker).</summary>
        Level3 = 3
    End Enum

End Namespace
