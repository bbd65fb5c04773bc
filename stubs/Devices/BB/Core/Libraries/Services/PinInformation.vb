' Stand-in for the PIN pad library (BB.Core.Libraries.Services): what the PIN pad answers to a
' PIN entry.
Namespace BB.Core.Libraries.Services

    ''' <summary>
    ''' A PIN entry on the PIN pad: the key serial number (KSN) and PIN block, or the text of what
    ''' went wrong in Exception.
    ''' </summary>
    Public Class PinInformation

        Public Property Ksn As String
        Public Property PinBlock As String
        Public Property Exception As String

    End Class

End Namespace
