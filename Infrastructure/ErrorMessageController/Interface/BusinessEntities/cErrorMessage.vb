Namespace ErrorMessageController.Interface.BusinessEntities

    ''' <summary>A message of the system's message table, shown to the user with its number.</summary>
    Public Class cErrorMessage

        ''' <summary>
        ''' The message box icon it calls for (16 error, 48 warning, 64 information); Nothing when
        ''' none is set.
        ''' </summary>
        Public Property MessageBoxType() As Integer?

        ''' <summary>The message number the user sees.</summary>
        Public Property PublicErrorCd() As Integer

        ''' <summary>The text; some texts are String.Format templates ({0}, {1}).</summary>
        Public Property PublicErrorDc() As String
    End Class

End Namespace
