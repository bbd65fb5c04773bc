Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.UIOutputImageController.Interface.BusinessEntities

Namespace UIOutputImageController.Interface.Services

    ''' <summary>The images printouts use.</summary>
    Public Interface IUIOutputImageService

        ''' <summary>
        ''' Takes no type filter, so a caller searches the returned list for the ImageTypeCd it
        ''' needs.
        ''' </summary>
        Function GetUIOutputImages() As ClientList(Of cUIOutputImage)
    End Interface

End Namespace
