' The modes that wait for their caller through the registry value: each test plays that caller.
Public Class CallerTests
    Inherits ProgramTest

    ''' <summary>Hands bindpdf three images of different sizes, one at a time, then "end".</summary>
    Private Function Bind(ByVal backPage As String, ByVal toTiff As Boolean, Optional ByVal toCmyk As Boolean = False) As String
        ' The sizes differ so that each output page or frame shows which image its size came from.
        Dim images = {MakeJpeg("1.jpg", 120, 80), MakeJpeg("2.jpg", 90, 60), MakeJpeg("3.jpg", 200, 100)}
        Dim output = Path.Combine(Work, "bound")
        Dim program = Start(Title, "0", output, "Img", "bindpdf", backPage, "", toTiff.ToString(), "72", toCmyk.ToString())
        For Each image In images
            Setting("Img", image)
            ' The program empties Img once it has taken a path. Waiting for that before the next
            ' write keeps a path that hasn't been read yet from being replaced in the single
            ' value.
            WaitFor(Function() Setting("Img") = "", "the program to take " & image)
        Next
        Setting("Img", "end")
        Finish(program)
        Return output
    End Function

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub BindPdfGivesPagesOfTheFirstImageSize(ByVal toCmyk As Boolean)
        Assert.Equal(Enumerable.Repeat(New Size(120, 80), 3), PdfPages(Bind("", False, toCmyk) & ".pdf"))
    End Sub

    <Fact>
    Public Sub BindPdfPutsTheBackPageAfterEachImage()
        Dim back = MakeJpeg("back.jpg", 50, 70)
        ' Three images, each followed by the 50 by 70 back page, make 6 pages, and all of them are
        ' expected at the back image's size.
        Assert.Equal(Enumerable.Repeat(New Size(50, 70), 6), PdfPages(Bind(back, False) & ".pdf"))
    End Sub

    <Fact>
    Public Sub BindPdfToTiffWritesLzwFrames()
        Dim frames = TiffFrames(Bind("", True) & ".tiff")
        ' Each frame reads as {width, height, compression, bits per sample}. 5 is TIFF's code for
        ' LZW, and each frame is at the first image's 120 by 80.
        Assert.Equal(Enumerable.Repeat({120, 80, 5, 8}, 3), frames)
    End Sub

    <Fact>
    Public Sub SplitPdfRendersPagesAndTakesBackImages()
        Dim images = Directory.CreateDirectory(Path.Combine(Work, "images")).FullName
        Dim output = Path.Combine(Work, "out.pdf")
        Dim program = Start(Title, MakePdf("two.pdf", New Size(300, 200), New Size(200, 300)), output, "Page", "splitpdf", images)
        ' 0002.jpg appearing means both pages are rendered before any replacement image is
        ' offered.
        WaitFor(Function() IO.File.Exists(Path.Combine(images, "0002.jpg")), "the pages")
        Assert.Equal(New Size(300, 200), ImageSize(Path.Combine(images, "0001.jpg")))
        MakeJpeg("images/A0001.jpg", 120, 80)
        Setting("Page", "1")
        ' The program answers by writing "1/2" into the same value, and only then is the second
        ' page offered.
        WaitFor(Function() Setting("Page") = "1/2", "page 1")
        MakeJpeg("images/A0002.jpg", 90, 60)
        Setting("Page", "2")
        Finish(program)
        Assert.Equal({New Size(120, 80), New Size(90, 60)}, PdfPages(output))
        Assert.Empty(Directory.GetFiles(images, "A*"))
    End Sub

    <Theory>
    <InlineData("lzw", 5, 8)>
    <InlineData("ccitt4", 4, 1)>
    Public Sub MakeTifKeepsEachImageSize(ByVal compression As String, ByVal scheme As Integer, ByVal bits As Integer)
        Dim images = Directory.CreateDirectory(Path.Combine(Work, "images")).FullName
        MakeJpeg("images/0001.jpg", 120, 80)
        MakeJpeg("images/0002.jpg", 90, 60)
        MakeJpeg("images/0003.jpg", 200, 100)
        Dim output = Path.Combine(Work, "out.tif")
        ' Run blocks until the program exits, so the value it waits for is set beforehand, to the
        ' image count 3.
        Setting("Ready", "3")
        Run(Title, images, output, "Ready", "maketif", compression, "4", "3")
        ' 4 is TIFF's code for CCITT group 4, written at one bit a sample.
        Assert.Equal({({120, 80, scheme, bits}), ({90, 60, scheme, bits}), ({200, 100, scheme, bits})}, TiffFrames(output))
        Assert.False(IO.File.Exists(Path.Combine(ExeFolder, "Tmp.pdf")))
    End Sub
End Class
