Imports System.Runtime.CompilerServices

Namespace Infrastructure.Interface.WICExtensions

    ''' <summary>
    ''' Extension methods shared by the modules.
    ''' </summary>
    Public Module WICExtensions

        ''' <summary>
        ''' True when both strings hold the same text, ignoring case; Nothing equals only Nothing.
        ''' </summary>
        <Extension()>
        Public Function IsEqual(ByVal value As String, ByVal other As String) As Boolean
            Return String.Equals(value, other, StringComparison.OrdinalIgnoreCase)
        End Function

    End Module

End Namespace
