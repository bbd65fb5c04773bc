Imports TALMEBEX.CodeController.Interface.BusinessEntities

Namespace CodeController.Interface.Services

    ''' <summary>The code tables of the system.</summary>
    Public Interface ICodeService

        ''' <summary>
        ''' The code table of that number (eCodes and eCodeType values are table numbers), or
        ''' Nothing when there is no such table.
        ''' </summary>
        ''' <param name="cacheList">False to read the table afresh rather than from the cache.</param>
        ''' <param name="activeOnly">True to leave out codes that are no longer in use.</param>
        Function GetCodeList(ByVal CodeTableNr As Integer, Optional ByVal cacheList As Boolean = True, Optional ByVal activeOnly As Boolean = False) As cCodeType
    End Interface

End Namespace
