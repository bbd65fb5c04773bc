Namespace ClinicServicesDataModule.Interface.BusinessEntities

    ''' <summary>One food of a manual balance adjustment on an EBT card.</summary>
    Public Class cEBTAdjustmentFood

        Public Property Category As Integer
        Public Property Ctg_ID As Guid
        Public Property FirstUseDt As DateTimeOffset?
        Public Property IssueDt As DateTimeOffset?
        Public Property LastUseDt As DateTimeOffset?
        Public Property PCon_ID As Guid?
        Public Property Prod_ID As Guid
        Public Property Quantity As Decimal?
        Public Property SubCategory As Integer

        ''' <summary>
        ''' The quantity as a grid shows and edits it (e.g. "2.5"); blank when there is none, and
        ''' a blank entry leaves none.
        ''' </summary>
        Public Property FormattedQuantity As String
            Get
                If Not Quantity.HasValue Then Return String.Empty
                Return Quantity.Value.ToString("0.##")
            End Get
            Set(ByVal value As String)
                If String.IsNullOrWhiteSpace(value) Then
                    Quantity = Nothing
                Else
                    Quantity = CDec(value)
                End If
            End Set
        End Property

    End Class

End Namespace
