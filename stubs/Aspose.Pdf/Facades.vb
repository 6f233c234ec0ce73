' A small replacement of the Aspose.Pdf members that YCImgTool's Form1.vb calls: the converter that
' MakeTiff uses to turn a PDF into a multi-page TIFF.
Namespace Aspose.Pdf.Facades
    Public Class PdfConverter
        Private Doc As Document
        Public Property Resolution As Devices.Resolution

        Public Sub BindPdf(ByVal fileName As String)
            Doc = New Document(fileName)
        End Sub

        Public Sub SaveAsTIFF(ByVal fileName As String, ByVal compression As Devices.CompressionType)
            Dim device As New Devices.TiffDevice(Resolution, New Devices.TiffSettings With {.Compression = compression})
            device.Process(Doc, fileName)
        End Sub

        Public Sub Dispose()
            If Doc IsNot Nothing Then Doc.Dispose()
        End Sub
    End Class
End Namespace
