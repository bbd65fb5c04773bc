' Stand-in for the card reader library's data definitions (EDISDataDefinitions): one benefit
' period as a smart card holds it.
Namespace EDISDataDefinitions

    ''' <summary>
    ''' One benefit period of a card: its dates, where and when it was issued, and its foods as two
    ''' lists of the same length: ItemCode (category, 2 digits, then subcategory, 3 digits) and
    ''' AvailableUnits (on a smart card in hundredths of a unit, e.g. "150" is 1.5).
    ''' </summary>
    Public Class BenefitsData

        Public Property StartDate As String
        Public Property EndDate As String
        ''' <summary>The period the benefits belong to, as the date its period starts.</summary>
        Public Property FiscalYearMonth As String
        Public Property IssueDate As String
        ''' <summary>The issue time as "HHmm".</summary>
        Public Property IssueTime As String
        Public Property IssuingSiteID As String
        Public Property ItemCode As New List(Of String)
        Public Property AvailableUnits As New List(Of String)
        ''' <summary>The EBT host's unique benefit IDs applied to the period (online cards).</summary>
        Public Property AllUniqueBenefitIDs As New List(Of Long)

        ''' <summary>A copy of the period with lists of its own.</summary>
        Public Function Clone() As BenefitsData
            Dim copy As BenefitsData = CType(MemberwiseClone(), BenefitsData)
            copy.ItemCode = New List(Of String)(ItemCode)
            copy.AvailableUnits = New List(Of String)(AvailableUnits)
            copy.AllUniqueBenefitIDs = New List(Of Long)(AllUniqueBenefitIDs)
            Return copy
        End Function

    End Class

End Namespace
