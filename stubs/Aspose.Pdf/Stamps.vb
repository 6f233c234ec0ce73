' A small replacement of the Aspose.Pdf members that YCImgTool's Form1.vb calls: the stamps that
' Page.AddStamp draws. Only image stamps are drawn; no job of Form1 draws a TextStamp.
Namespace Aspose.Pdf
    Public MustInherit Class Stamp
        Public Property XIndent As Double
        Public Property YIndent As Double
        Public Property Width As Double
        Public Property Height As Double
        Public Property Background As Boolean

        ' The id only names the stamp; nothing here reads it back.
        Public Sub SetStampId(ByVal id As Integer)
        End Sub
    End Class

    Public Class ImageStamp
        Inherits Stamp
        Friend ReadOnly Image As Bitmap
        Public Property Quality As Integer = 100

        ''' <summary>Reads the image at once; throws when it can't be decoded. Width and Height start at its size in pixels.</summary>
        Public Sub New(ByVal fileName As String)
            Using ms As New MemoryStream(File.ReadAllBytes(fileName)), img = System.Drawing.Image.FromStream(ms)
                Image = New Bitmap(img)
            End Using
            Width = Image.Width
            Height = Image.Height
        End Sub
    End Class

    Public Class TextState
        Public Property FontSize As Single
        Public Property FontStyle As Text.FontStyles
        Public Property Font As Text.Font
        Public Property ForegroundColor As Color
    End Class

    Public Class TextStamp
        Inherits Stamp
        Public ReadOnly Property TextState As New TextState

        Public Sub New(ByVal text As String)
        End Sub
    End Class
End Namespace

Namespace Aspose.Pdf.Text
    Public Enum FontStyles
        Bold = 1
    End Enum

    Public Class Font
    End Class

    Public NotInheritable Class FontRepository
        Public Shared Function FindFont(ByVal name As String) As Font
            Return New Font
        End Function
    End Class
End Namespace
