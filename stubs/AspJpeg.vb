' Stand-in for Persits' AspJPEG image component (the COM class "Persits.Jpeg", which does not exist
' under Mono): the members the code calls, resizing with System.Drawing (Debian's libgdiplus).
Imports System.Drawing
Imports System.Runtime.InteropServices

Namespace Persits

    <ProgId("Persits.Jpeg")>
    Public Class Jpeg
        Private Picture As Image
        ' The size Save writes; Open sets them to the picture's own.
        Public Width, Height As Integer
        Public PNGOutput As Boolean

        Public Sub Open(ByVal path As String)
            Picture = Image.FromStream(New MemoryStream(File.ReadAllBytes(path)))
            Width = Picture.Width
            Height = Picture.Height
        End Sub

        Public ReadOnly Property OriginalWidth As Integer
            Get
                Return Picture.Width
            End Get
        End Property

        Public ReadOnly Property OriginalHeight As Integer
            Get
                Return Picture.Height
            End Get
        End Property

        ' Save always draws into an RGB bitmap, so there is nothing left to convert.
        Public Sub ToRGB()
        End Sub

        ' Writes the picture at Width x Height, as PNG when PNGOutput is set, else as JPEG.
        Public Sub Save(ByVal path As String)
            Using b As New Bitmap(Picture, Width, Height)
                b.Save(path, If(PNGOutput, Imaging.ImageFormat.Png, Imaging.ImageFormat.Jpeg))
            End Using
        End Sub
    End Class

End Namespace
