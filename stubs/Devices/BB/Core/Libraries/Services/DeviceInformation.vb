' Stand-in for the PIN pad library (BB.Core.Libraries.Services): what the PIN pad answers when
' asked about itself.
Namespace BB.Core.Libraries.Services

    ''' <summary>The PIN pad's answer: blank Exception when a PIN pad is there, else why not.</summary>
    Public Class DeviceInformation

        Public Property Exception As String

    End Class

End Namespace
