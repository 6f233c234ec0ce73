' One test a mode, each starting the program as its caller does.
Public Class ModeTests
    Inherits ProgramTest

    <Fact>
    Public Sub NoArgumentsJustEnds()
        ' With no fields, Start passes only the executable's path, and the program must still exit
        ' with code 0.
        Run()
    End Sub

    <Fact>
    Public Sub UnicodeRewritesTheFileAsUtf16()
        Dim file = Path.Combine(Work, "text.txt")
        IO.File.WriteAllText(file, "影像工具，你好", New Text.UTF8Encoding(False))
        Run(Title, file, "unicode")
        Dim bytes = IO.File.ReadAllBytes(file)
        ' FF FE is the UTF-16 little-endian byte order mark, and the rest must decode back to the
        ' same text.
        Assert.Equal({&HFF, &HFE}, bytes.Take(2).Select(Function(b) CInt(b)))
        Assert.Equal("影像工具，你好", Text.Encoding.Unicode.GetString(bytes, 2, bytes.Length - 2))
    End Sub

    ''' <summary>A TIFF of three gray pages.</summary>
    Private Function MakeTiff() As String
        Dim file = Path.Combine(Work, "three.tif")
        Using tif = Tiff.Open(file, "w")
            For page = 0 To 2
                tif.SetField(TiffTag.IMAGEWIDTH, 16)
                tif.SetField(TiffTag.IMAGELENGTH, 8)
                tif.SetField(TiffTag.BITSPERSAMPLE, 8)
                tif.SetField(TiffTag.SAMPLESPERPIXEL, 1)
                tif.SetField(TiffTag.PHOTOMETRIC, Photometric.MINISBLACK)
                tif.SetField(TiffTag.SUBFILETYPE, FileType.PAGE)
                For y = 0 To 7
                    ' Every pixel of page n has the gray level n times 100, giving 0, 100 and 200.
                    tif.WriteScanline(Enumerable.Repeat(CByte(page * 100), 16).ToArray(), y)
                Next
                tif.WriteDirectory()
            Next
        End Using
        Return file
    End Function

    <Fact>
    Public Sub GetTiffPagesCountsFramesOrZero()
        ' The count of frames goes into the value named by the fourth field, here Pages. A file
        ' that isn't an image gives "0".
        Run(Title, MakeTiff(), "x", "Pages", "gettiffpages", "none")
        Assert.Equal("3", Setting("Pages"))
        Dim notImage = Path.Combine(Work, "not.tif")
        IO.File.WriteAllText(notImage, "not an image")
        Run(Title, notImage, "x", "Pages", "gettiffpages", "none")
        Assert.Equal("0", Setting("Pages"))
    End Sub

    <Fact>
    Public Sub SplitTiffWalksEveryPage()
        Run(Title, MakeTiff(), Work, "Prog", "splittiff", "none")
        ' With the key Prog, the progress shows in PageIndexProg, which ends at 3 for the three
        ' pages.
        Assert.Equal("3", Setting("PageIndexProg"))
    End Sub

    <Fact>
    Public Sub GetPdfPagesGivesCountSizeAndPreview()
        Dim preview = Path.Combine(ExeFolder, "Tmp.jpg")
        ' Deleted first so that the size check below reads the preview from this run.
        IO.File.Delete(preview)
        Run(Title, MakePdf("two.pdf", New Size(300, 200), New Size(200, 300)), "x", "Pages", "getpdfpages", "144", "90")
        Assert.Equal({"2", "300", "200"}, {Setting("Pages"), Setting("PdfW"), Setting("PdfH")})
        ' The 300 by 200 points scaled by 144 / 72 give 600 by 400 pixels.
        Assert.Equal(New Size(600, 400), ImageSize(preview))

        For Each key In {"Pages", "PdfW", "PdfH"}
            ' A failing run must write none of the three values, so each is set beforehand to a
            ' marker to compare against.
            Setting(key, "kept")
        Next
        Dim notPdf = Path.Combine(Work, "not.pdf")
        IO.File.WriteAllText(notPdf, "not a pdf")
        Run(Title, notPdf, "x", "Pages", "getpdfpages", "144", "90")
        Assert.Equal({"kept", "kept", "kept"}, {Setting("Pages"), Setting("PdfW"), Setting("PdfH")})
    End Sub

    ''' <summary>Crops a PDF of 600x800-point pages by "10|20|30|40"; returns its output.</summary>
    Private Function Cut(ByVal pages As Integer) As String
        Dim output = Path.Combine(Work, "cut.pdf")
        Run(Title, MakePdf("pages.pdf", Enumerable.Repeat(New Size(600, 800), pages).ToArray()), output, "Prog", "cutpdf", "10|20|30|40")
        Return output
    End Function

    <Fact>
    Public Sub CutPdfCropsEachMarginOfItsOwnSide()
        Dim output = Cut(2)
        Assert.Equal("2/2", Setting("Prog"))
        ' The 600 by 800 page is cut by "10|20|30|40" read as percents of left, top, right and
        ' bottom: 60 in from the left, 320 up from the bottom, 180 off the right and 160 off the
        ' top, giving [60 320 420 640].
        Assert.Equal(2, Regex.Matches(IO.File.ReadAllText(output), "/CropBox\[ ?60 320 420 640\]").Count)
        ' PdfPages measures the crop box, so each page reports the cropped 360 by 320.
        Assert.Equal(Enumerable.Repeat(New Size(360, 320), 2), PdfPages(output))
    End Sub

    <Fact>
    Public Sub CutPdfStopsCroppingAfterTenPages()
        Dim output = Cut(12)
        ' Progress stops at "10/12", and the last 2 pages keep 600 by 800.
        Assert.Equal("10/12", Setting("Prog"))
        Assert.Equal(Enumerable.Repeat(New Size(360, 320), 10).Concat(Enumerable.Repeat(New Size(600, 800), 2)), PdfPages(output))
    End Sub
End Class
