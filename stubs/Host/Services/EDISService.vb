' Stand-in for the host's card reader service (EDISController): hands the module the card reader,
' the EDIS stand-in over card.xml (the card in the reader) and reader.xml (the reader's settings)
' in the data folder, and reads the card's PAN, checking it against the system's BIN and type.
Imports TALMEBEX.EDISController.Interface.Services

Namespace Host

    ''' <summary>The card reader service over the EDIS stand-in and the data folder's card and reader files.</summary>
    Public Class EDISService
        Implements IEDISService

        Private Const CardFile As String = "card.xml"
        Private Const ReaderFile As String = "reader.xml"

        Private _edis As EDIS.EDIS
        Private _errorMessage As String = String.Empty
        Private _invalidCardForSystem As Boolean

        ''' <summary>
        ''' Connects the card reader, anew when reset is True or none is held; blank when it
        ''' answers, else the reader's message.
        ''' </summary>
        Public Function InitializeEDIS(Optional ByVal reset As Boolean = False) As String Implements IEDISService.InitializeEDIS
            If reset OrElse _edis Is Nothing Then
                _edis = New EDIS.EDIS(HostData.FilePath(CardFile), HostData.FilePath(ReaderFile))
            End If
            _errorMessage = String.Empty
            If _edis.IsTerminalDunsel() Then Return _edis.CardResult.LastErrorMessage
            Return String.Empty
        End Function

        Public ReadOnly Property EDIS As EDIS.EDIS Implements IEDISService.EDIS
            Get
                Return _edis
            End Get
        End Property

        Public Function TerminalCheck() As Boolean Implements IEDISService.TerminalCheck
            Return String.IsNullOrWhiteSpace(InitializeEDIS())
        End Function

        ''' <summary>
        ''' Reads the PAN and checks it as the module checks a PAN: the first six digits are the
        ''' BIN and the eighth digit the type. languageCd is not needed by the stand-in's reader.
        ''' </summary>
        Public Function ReadPAN(ByVal languageCd As String, ByVal validPANBIN As String, ByVal validPANType As String) As String Implements IEDISService.ReadPAN
            _invalidCardForSystem = False
            _errorMessage = String.Empty
            Dim pan As String = _edis.ReadPAN()
            If pan.Length > 0 AndAlso (pan.Length < 8 OrElse pan.Substring(0, 6) <> validPANBIN OrElse
                                       (Not String.IsNullOrWhiteSpace(validPANType) AndAlso pan.Substring(7, 1) <> validPANType)) Then
                _invalidCardForSystem = True
                _errorMessage = "Card " & pan & " is not of BIN " & validPANBIN & If(String.IsNullOrWhiteSpace(validPANType), "", " and type " & validPANType)
                Return String.Empty
            End If
            Return pan
        End Function

        Public ReadOnly Property InvalidCardForSystem As Boolean Implements IEDISService.InvalidCardForSystem
            Get
                Return _invalidCardForSystem
            End Get
        End Property

        ''' <summary>The reader's message when its last call failed, else the service's own.</summary>
        Public ReadOnly Property ErrorMessage As String Implements IEDISService.ErrorMessage
            Get
                If _edis IsNot Nothing AndAlso Not _edis.CardResult.LastSuccess Then
                    Return _edis.CardResult.LastErrorMessage
                End If
                Return _errorMessage
            End Get
        End Property

    End Class

End Namespace
