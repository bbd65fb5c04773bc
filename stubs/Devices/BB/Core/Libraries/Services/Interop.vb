' Stand-in for the PIN pad library (BB.Core.Libraries.Services): a PIN pad whose settings are in
' pinpad.xml in the data folder (EBT_HOST_DATA, else "data" under the application folder): the
' device (blank, or no file: no PIN pad is set), the PIN the cardholder keys on it and its key
' serial number (KSN). The PIN block is the clear ISO 9564 format 0 block of the keyed PIN and the
' card's PAN.
Imports System.IO
Imports System.Text
Imports System.Xml.Linq

Namespace BB.Core.Libraries.Services

    ''' <summary>The PIN pad: takes a PIN from the cardholder and tells about itself.</summary>
    Public Class Interop

        Private Const SettingsFile As String = "pinpad.xml"
        Private Const NoDevice As String = "No PIN pad device is set"

        ''' <summary>Tells whether a PIN pad is there: blank Exception when one is set.</summary>
        Public Function GetDeviceInformation(ByVal challengeID As String) As DeviceInformation
            Return New DeviceInformation With {.Exception = If(Device() Is Nothing, NoDevice, String.Empty)}
        End Function

        ''' <summary>
        ''' Shows the prompt and takes the PIN the cardholder keys (setting KeyedPIN), which must be
        ''' minLength to maxLength digits; returns the pad's KSN and the PIN block made from the PIN
        ''' and the PAN, or the reason in Exception. challengeID and flag are not needed by the
        ''' stand-in.
        ''' </summary>
        Public Function GetPinInformation(ByVal challengeID As String, ByVal prompt As String, ByVal pan As String, ByVal minLength As Integer, ByVal maxLength As Integer, ByVal flag As Boolean) As PinInformation
            Dim settings As XElement = Device()
            If settings Is Nothing Then Return New PinInformation With {.Exception = NoDevice}
            Console.WriteLine("PIN pad " & settings.@Device & ": " & prompt)
            Dim pin As String = If(settings.@KeyedPIN, String.Empty).Trim()
            If pin.Length < minLength OrElse pin.Length > maxLength OrElse Not pin.All(AddressOf Char.IsDigit) Then
                Return New PinInformation With {.Exception = "The PIN keyed is not " & minLength & " to " & maxLength & " digits"}
            End If
            Return New PinInformation With {.Ksn = settings.@Ksn, .PinBlock = PinBlock(pin, pan)}
        End Function

        ''' <summary>The PIN pad's settings; Nothing when no device is set.</summary>
        Private Function Device() As XElement
            Dim folder As String = Environment.GetEnvironmentVariable("EBT_HOST_DATA")
            If String.IsNullOrEmpty(folder) Then
                folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")
            End If
            Dim settingsPath As String = Path.Combine(folder, SettingsFile)
            If Not File.Exists(settingsPath) Then Return Nothing
            Dim settings As XElement = XElement.Load(settingsPath)
            Return If(String.IsNullOrWhiteSpace(settings.@Device), Nothing, settings)
        End Function

        ''' <summary>
        ''' ISO 9564 format 0: "0", the PIN length and the PIN padded with F to 16 hex digits, XOR
        ''' "0000" and the 12 rightmost digits of the PAN without its check digit.
        ''' </summary>
        Private Shared Function PinBlock(ByVal pin As String, ByVal pan As String) As String
            Dim pinField As String = ("0" & pin.Length.ToString("X") & pin).PadRight(16, "F"c)
            Dim panField As String = "0000" & pan.Substring(pan.Length - 13, 12)
            Dim block As New StringBuilder
            For i As Integer = 0 To 15
                block.Append((Convert.ToInt32(pinField.Substring(i, 1), 16) Xor Convert.ToInt32(panField.Substring(i, 1), 16)).ToString("X"))
            Next
            Return block.ToString()
        End Function

    End Class

End Namespace
