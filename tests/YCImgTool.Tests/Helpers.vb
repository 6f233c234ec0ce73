' Starts YCImgTool.exe as its calling program does, plays that caller through the registry, and
' makes and reads the files of the tests.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public MustInherit Class ProgramTest
    Implements IDisposable
    Protected Const Title As String = "YCImgToolTests"
    Protected Shared ReadOnly ExeFolder As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c)
    Protected ReadOnly Work As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ycimgtool-" & Guid.NewGuid().ToString("N"))).FullName

    ''' <summary>Each test starts with no registry values left by an earlier one.</summary>
    Protected Sub New()
        If GetAllSettings(Title, "Default") IsNot Nothing Then DeleteSetting(Title)
    End Sub

    ''' <summary>Starts the program with the fields joined by tabs, as one argument.</summary>
    Protected Shared Function Start(ParamArray fields() As String) As Process
        Dim args = """" & Path.Combine(ExeFolder, "YCImgTool.exe") & """"
        If fields.Length > 0 Then args &= " """ & String.Join(vbTab, fields) & """"
        Dim info As New ProcessStartInfo("mono", args) With {.UseShellExecute = False}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        ' The system code page that the unicode mode reads is UTF-8.
        info.EnvironmentVariables("LANG") = "C.UTF-8"
        Return Process.Start(info)
    End Function

    Protected Shared Sub Finish(ByVal program As Process)
        If Not program.WaitForExit(60000) Then program.Kill()
        Assert.True(program.HasExited AndAlso program.ExitCode = 0, "the program did not end with exit code 0")
    End Sub

    Protected Shared Sub Run(ParamArray fields() As String)
        Finish(Start(fields))
    End Sub

    Protected Shared Function Setting(ByVal key As String) As String
        Return GetSetting(Title, "Default", key, "")
    End Function

    Protected Shared Sub Setting(ByVal key As String, ByVal value As String)
        SaveSetting(Title, "Default", key, value)
    End Sub

    ''' <summary>Waits at most 30 seconds for what the program is to do.</summary>
    Protected Shared Sub WaitFor(ByVal done As Func(Of Boolean), ByVal what As String)
        Dim clock = Stopwatch.StartNew()
        While Not done() And clock.ElapsedMilliseconds < 30000
            Threading.Thread.Sleep(50)
        End While
        Assert.True(done(), "timed out waiting for " & what)
    End Sub

    ''' <summary>A PDF whose pages, of the given sizes in points, are blank.</summary>
    Protected Function MakePdf(ByVal name As String, ParamArray sizes() As Size) As String
        Dim pdf As New Text.StringBuilder("%PDF-1.4" & vbLf & "1 0 obj<</Type/Catalog/Pages 2 0 R>>endobj" & vbLf)
        pdf.Append("2 0 obj<</Type/Pages/Count " & sizes.Length & "/Kids[")
        For i = 0 To sizes.Length - 1
            pdf.Append((i + 3) & " 0 R ")
        Next
        pdf.Append("]>>endobj" & vbLf)
        For i = 0 To sizes.Length - 1
            pdf.Append((i + 3) & " 0 obj<</Type/Page/Parent 2 0 R/MediaBox[0 0 " & sizes(i).Width & " " & sizes(i).Height & "]>>endobj" & vbLf)
        Next
        pdf.Append("trailer<</Root 1 0 R>>" & vbLf & "%%EOF" & vbLf)
        Dim file = Path.Combine(Work, name)
        IO.File.WriteAllText(file, pdf.ToString())
        Return file
    End Function

    ''' <summary>A JPEG of that size, which appears whole under its name.</summary>
    Protected Function MakeJpeg(ByVal name As String, ByVal width As Integer, ByVal height As Integer) As String
        Dim file = Path.Combine(Work, name)
        Using img As New Bitmap(width, height), g = Graphics.FromImage(img)
            g.Clear(Color.SteelBlue)
            img.Save(file & ".part", Imaging.ImageFormat.Jpeg)
        End Using
        IO.File.Move(file & ".part", file)
        Return file
    End Function

    Protected Shared Function ImageSize(ByVal file As String) As Size
        Using img = Image.FromFile(file)
            Return img.Size
        End Using
    End Function

    ''' <summary>The size in points of each page of a PDF.</summary>
    Protected Shared Function PdfPages(ByVal file As String) As Size()
        Using pdf As New Aspose.Pdf.Document(file)
            Return Enumerable.Range(1, pdf.Pages.Count).Select(Function(n) New Size(CInt(pdf.Pages(n).Rect.Width), CInt(pdf.Pages(n).Rect.Height))).ToArray()
        End Using
    End Function

    ''' <summary>Width, height, compression and bits per sample of each frame of a TIFF.</summary>
    Protected Shared Function TiffFrames(ByVal file As String) As Integer()()
        Using tif = Tiff.Open(file, "r")
            Return Enumerable.Range(0, tif.NumberOfDirectories()).Select(Function(i)
                                                                            tif.SetDirectory(CShort(i))
                                                                            Return {TiffTag.IMAGEWIDTH, TiffTag.IMAGELENGTH, TiffTag.COMPRESSION, TiffTag.BITSPERSAMPLE}.Select(Function(t) tif.GetField(t)(0).ToInt()).ToArray()
                                                                        End Function).ToArray()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Work, True)
    End Sub
End Class
