Namespace EDISController.Interface.Services

    ''' <summary>
    ''' The host's card reader service: finds the card reader, hands it out, and reads the PAN of
    ''' the card in it, checking that the card belongs to the system.
    ''' </summary>
    Public Interface IEDISService

        ''' <summary>
        ''' Connects the card reader (anew when reset is True); blank when it answers, else the
        ''' reason it does not.
        ''' </summary>
        Function InitializeEDIS(Optional ByVal reset As Boolean = False) As String

        ''' <summary>The card reader of the last InitializeEDIS; Nothing before the first.</summary>
        ReadOnly Property EDIS As EDIS.EDIS

        ''' <summary>True when the card reader answers.</summary>
        Function TerminalCheck() As Boolean

        ''' <summary>
        ''' The PAN of the card in the reader, or empty when none is read or the card's BIN (first
        ''' six digits) or type (eighth digit, when a type is given) is not the system's.
        ''' </summary>
        Function ReadPAN(ByVal languageCd As String, ByVal validPANBIN As String, ByVal validPANType As String) As String

        ''' <summary>True when the last ReadPAN found a card of another BIN or type.</summary>
        ReadOnly Property InvalidCardForSystem As Boolean

        ''' <summary>Why the last call of the service or the reader failed; blank after a success.</summary>
        ReadOnly Property ErrorMessage As String

    End Interface

End Namespace
