' Stand-in for the code table module's service: reads the code tables from codes.xml in the
' host data folder.
Imports TALMEBEX.CodeController.Interface.BusinessEntities
Imports TALMEBEX.CodeController.Interface.Services

Namespace Host

    ''' <summary>
    ''' The code tables of codes.xml, one codeType element (CodeTableNr) per table with its codes
    ''' in cCodeList. The file is read on every call, so there is no cache to bypass and each
    ''' caller gets its own copy; the file holds only codes in use.
    ''' </summary>
    Public Class CodeService
        Implements ICodeService

        Private Const DataFile As String = "codes.xml"

        Public Function GetCodeList(ByVal CodeTableNr As Integer, Optional ByVal cacheList As Boolean = True, Optional ByVal activeOnly As Boolean = False) As cCodeType Implements ICodeService.GetCodeList
            Return HostData.Load(Of cCodeType)(DataFile, "codeType").FirstOrDefault(Function(table) table.CodeTableNr = CodeTableNr)
        End Function

    End Class

End Namespace
