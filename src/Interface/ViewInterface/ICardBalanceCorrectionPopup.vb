Namespace [Interface].ViewInterface

    ''' <summary>
    ''' The balance correction popup's view interface under its interface namespace: the same
    ''' members as the presenter's ICardBalanceCorrectionPopup, which it joins.
    ''' </summary>
    Public Interface ICardBalanceCorrectionPopup
        Inherits EBTCardReader.ICardBalanceCorrectionPopup
    End Interface

End Namespace
