Namespace UIOutputImageController.Interface.BusinessEntities

    ''' <summary>An image for printouts, e.g. a receipt's header ("CLNS") or footer ("BRST").</summary>
    Public Class cUIOutputImage

        ''' <summary>What the image is for.</summary>
        Public Property ImageTypeCd() As String

        ''' <summary>The image file's bytes (e.g. a PNG).</summary>
        Public Property OutputImage() As Byte()
    End Class

End Namespace
