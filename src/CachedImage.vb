''' <summary>
''' Pairs a bitmap with the key it is cached under and exposes both read-only; transparency changes
''' alter that same bitmap in place, so every holder of the reference sees them.
''' </summary>
Public Class CachedImage

    Private image As System.Drawing.Bitmap
    Private imageName As String

    Public Sub MakeTransparent()

        ' The top-left pixel's colour is taken as the background colour to clear.
        Dim transColor As Color = image.GetPixel(0, 0)
        image.MakeTransparent(transColor)

    End Sub

    Public Sub MakeTransparent(ByVal transColor As Color)

        image.MakeTransparent(transColor)

    End Sub

    Public ReadOnly Property Key As String
        Get
            Dim result As String = imageName
            Return result
        End Get
    End Property

    Public ReadOnly Property Bitmap As System.Drawing.Bitmap
        Get
            Dim result As System.Drawing.Bitmap = image
            Return result
        End Get
    End Property

    Public Sub New(ByVal name As String, ByRef bmp As System.Drawing.Bitmap)

        image = bmp
        imageName = name

    End Sub

End Class
