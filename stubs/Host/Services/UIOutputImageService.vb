' Stand-in for the printout image module's service: the images listed in images.xml, read from
' their files in the host data folder.
Imports System.IO
Imports System.Xml.Linq
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.UIOutputImageController.Interface.BusinessEntities
Imports TALMEBEX.UIOutputImageController.Interface.Services

Namespace Host

    ''' <summary>
    ''' The images of images.xml: each image element gives an ImageTypeCd and the File (in the
    ''' data folder) that holds the image.
    ''' </summary>
    Public Class UIOutputImageService
        Implements IUIOutputImageService

        Public Function GetUIOutputImages() As ClientList(Of cUIOutputImage) Implements IUIOutputImageService.GetUIOutputImages
            Return ToClientList(HostData.LoadFile("images.xml").Elements("image") _
                                .Select(Function(image) New cUIOutputImage With {.ImageTypeCd = image.@ImageTypeCd,
                                                                                  .OutputImage = File.ReadAllBytes(HostData.FilePath(image.@File))}))
        End Function

    End Class

End Namespace
