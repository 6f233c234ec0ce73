' A small replacement of the Aspose.Pdf members that YCImgTool's Form1.vb calls: the devices that
' render pages to JPEG (System.Drawing) and to multi-page TIFF (BitMiracle.LibTiff.NET).
Imports BitMiracle.LibTiff.Classic

Namespace Aspose.Pdf.Devices
    Public Class Resolution
        Friend ReadOnly Dpi As Integer

        Public Sub New(ByVal dpi As Integer)
            Me.Dpi = dpi
        End Sub
    End Class

    Public Class JpegDevice
        Private ReadOnly Res As Resolution
        Private ReadOnly Quality As Integer

        Public Sub New(ByVal resolution As Resolution, ByVal quality As Integer)
            Res = resolution
            Me.Quality = quality
        End Sub

        ''' <summary>
        ''' Process is Friend here, while Aspose's JpegDevice.Process(Page, String) is public, so
        ''' code outside this assembly has to render through Page.SendTo.
        ''' </summary>
        Friend Sub Process(ByVal page As Page, ByVal fileName As String)
            Dim codec = ImageCodecInfo.GetImageEncoders().First(Function(c) c.MimeType = "image/jpeg")
            Using img = page.Render(Res.Dpi), ms As New MemoryStream, params As New EncoderParameters(1)
                params.Param(0) = New EncoderParameter(Encoder.Quality, CLng(Quality))
                img.Save(ms, codec, params)
                File.WriteAllBytes(fileName, ms.ToArray())
            End Using
        End Sub
    End Class

    Public Enum CompressionType
        LZW
        None
        RLE
        CCITT3
        CCITT4
    End Enum

    Public Enum ColorDepth
        Format24bpp
    End Enum

    Public Enum ShapeType
        None
    End Enum

    Public Class TiffSettings
        Public Property Compression As CompressionType
        Public Property Depth As ColorDepth
        Public Property SkipBlankPages As Boolean
        Public Property Shape As ShapeType
    End Class

    Public Class TiffDevice
        Private ReadOnly Res As Resolution
        Private ReadOnly Settings As TiffSettings

        Public Sub New(ByVal resolution As Resolution, ByVal settings As TiffSettings)
            Res = resolution
            Me.Settings = settings
        End Sub

        ''' <summary>
        ''' Renders every page into one multi-page TIFF: LZW and None as 24-bit RGB, the CCITT
        ''' compressions and RLE (CCITT modified Huffman) as black and white.
        ''' </summary>
        Public Sub Process(ByVal document As Document, ByVal fileName As String)
            ' Only Compression is read from the settings here. Depth, SkipBlankPages and Shape
            ' change nothing, whereas Aspose's TiffDevice leaves blank pages out of the TIFF when
            ' SkipBlankPages is set.
            Dim mono = Settings.Compression <> CompressionType.LZW And Settings.Compression <> CompressionType.None
            Dim scheme = {Compression.LZW, Compression.NONE, Compression.CCITTRLE, Compression.CCITTFAX3, Compression.CCITTFAX4}(Settings.Compression)
            Dim count = document.Pages.Count
            Using tif = Tiff.Open(fileName, "w")
                For n = 1 To count
                    Using img = document.Pages(n).Render(Res.Dpi)
                        Dim bits = img.LockBits(New System.Drawing.Rectangle(0, 0, img.Width, img.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
                        Dim bgra(bits.Stride * bits.Height - 1) As Byte
                        Marshal.Copy(bits.Scan0, bgra, 0, bgra.Length)
                        img.UnlockBits(bits)
                        tif.SetField(TiffTag.IMAGEWIDTH, img.Width)
                        tif.SetField(TiffTag.IMAGELENGTH, img.Height)
                        tif.SetField(TiffTag.COMPRESSION, scheme)
                        tif.SetField(TiffTag.PLANARCONFIG, PlanarConfig.CONTIG)
                        tif.SetField(TiffTag.XRESOLUTION, CSng(Res.Dpi))
                        tif.SetField(TiffTag.YRESOLUTION, CSng(Res.Dpi))
                        tif.SetField(TiffTag.RESOLUTIONUNIT, ResUnit.INCH)
                        tif.SetField(TiffTag.SUBFILETYPE, FileType.PAGE)
                        tif.SetField(TiffTag.PAGENUMBER, n - 1, count)
                        tif.SetField(TiffTag.ROWSPERSTRIP, img.Height)
                        tif.SetField(TiffTag.SAMPLESPERPIXEL, If(mono, 1, 3))
                        tif.SetField(TiffTag.BITSPERSAMPLE, If(mono, 1, 8))
                        tif.SetField(TiffTag.PHOTOMETRIC, If(mono, Photometric.MINISWHITE, Photometric.RGB))
                        Dim row(If(mono, (img.Width + 7) \ 8, img.Width * 3) - 1) As Byte
                        For y = 0 To img.Height - 1
                            Array.Clear(row, 0, row.Length)
                            For x = 0 To img.Width - 1
                                Dim i = y * bits.Stride + x * 4
                                If Not mono Then
                                    row(x * 3) = bgra(i + 2) : row(x * 3 + 1) = bgra(i + 1) : row(x * 3 + 2) = bgra(i)
                                ElseIf CInt(bgra(i)) + bgra(i + 1) + bgra(i + 2) < 384 Then
                                    ' A dark pixel is a set bit: black under MINISWHITE.
                                    row(x \ 8) = row(x \ 8) Or CByte(&H80 >> (x Mod 8))
                                End If
                            Next
                            tif.WriteScanline(row, y)
                        Next
                        tif.WriteDirectory()
                    End Using
                Next
            End Using
        End Sub
    End Class
End Namespace
