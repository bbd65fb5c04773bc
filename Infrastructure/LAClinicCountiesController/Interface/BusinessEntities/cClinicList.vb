Namespace LAClinicCountiesController.Interface.BusinessEntities

    ''' <summary>A clinic of a local agency.</summary>
    Public Class cClinicList

        Public Property ID() As Guid
        Public Property Name() As String

        ''' <summary>The clinic's number, unique in the state.</summary>
        Public Property FFClinicID() As Integer

        ''' <summary>The clinic's number as its local agency and the EBT host know it.</summary>
        Public Property LocalAgencyNr() As Integer

        ''' <summary>The county FIPS code: the first two digits of the clinic's number.</summary>
        Public Property FIPSCode() As Integer

        ''' <summary>The clinic's identifier in this system: the last digits (up to eight) of its number.</summary>
        Public Property TALMEBEXId() As String

        ''' <summary>The ID of its local agency.</summary>
        Public Property LA_ID() As Guid

        ''' <summary>The number of its local agency.</summary>
        Public Property FFLocalAgencyID() As Integer
    End Class

End Namespace
