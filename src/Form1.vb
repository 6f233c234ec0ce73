' Runs as a one-shot helper: the tab-separated command line names a job (bind images into a PDF,
' split, crop, build a TIFF, or count pages), Form1_Load runs it, and End then stops the process
' before the form is shown. Progress, page counts and handshakes pass through settings stored with
' SaveSetting/GetSetting under the application title from field 0, section "Default", value name
' KeyName. Several jobs wait in DoEvents loops for the calling program to write a setting or an
' image file before each step. SplitAndCutPdf opens the shared Pdf document and starts Timer1.
' Timer1_Tick then stamps pages into that document, saves it and stops the timer, which ends the
' wait loop in Form1_Load.
Imports System.IO
Imports System.Drawing.Imaging

Public Class Form1
    ''' <summary>
    ''' Application name for every GetSetting/SaveSetting call, taken from field 0.
    ''' </summary>
    Dim MyAppTitle As String
    ''' <summary>
    ''' Setting name used both for progress text and as the handshake value the calling program
    ''' writes and this program clears or compares.
    ''' </summary>
    Dim KeyName As String
    Dim sFile As String
    Dim OutFile As String
    Dim Who As String
    ''' <summary>
    ''' Accumulates the multi-frame image in SaveAsTiff: it holds a clone of the first image, and
    ''' later frames are added to it.
    ''' </summary>
    Dim TiffSrc As Image
    Dim AppPath As String
    ''' <summary>
    ''' True when the "VLDMe" setting is "1"; when False, the crop and TIFF jobs stop after about
    ''' ten pages.
    ''' </summary>
    Dim MyVLD As Boolean
    ''' <summary>
    ''' Opened by SplitAndCutPdf and kept in a field because Timer1_Tick stamps into it and saves it
    ''' on later ticks.
    ''' </summary>
    Dim Pdf As Aspose.Pdf.Document
    ''' <summary>
    ''' Number of pages Timer1_Tick works through; SplitAndCutPdf limits it to 10 unless "VLDMe" is
    ''' "1".
    ''' </summary>
    Dim PdfPages As Integer
    ''' <summary>
    ''' Folder where split pages are rendered and where Timer1_Tick looks for the "A"-prefixed
    ''' images.
    ''' </summary>
    Dim ImagesFold As String
    ''' <summary>
    ''' Field layout: 0 application title, 1 source file, 2 output path or "unicode", 3 setting
    ''' name, 4 job name, then job-specific fields 5 to 9.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim c = Command.Trim()
        ' Cuts the executable path at its last separator. For C:\Tools\app.exe, i is 9 and AppPath
        ' becomes "C:\Tools".
        Dim i = InStrRev(Application.ExecutablePath, Path.DirectorySeparatorChar)
        AppPath = Strings.Left(Application.ExecutablePath, i - 1)
        If c <> "" Then
            Dim Fields() As String
            ' Fields 0 to 2 are read before errors are suppressed, so the command line must hold
            ' at least three tab-separated fields.
            Fields = c.Split(vbTab)
            MyAppTitle = Fields(0)
            MyVLD = GetSetting(MyAppTitle, "Default", "VLDMe") = "1"
            sFile = Fields(1)
            OutFile = Fields(2)
            ' "unicode" job: rewrites the source file in place from the system default encoding to
            ' UTF-16 and exits without reading any later field.
            If OutFile = "unicode" Then
                Dim sr As IO.StreamReader
                ' The whole text is read and the reader disposed before the writer opens the same
                ' path, because the writer truncates the file.
                sr = New IO.StreamReader(sFile, System.Text.Encoding.Default, False)
                Dim s As String = sr.ReadToEnd()
                sr.Dispose()
                sr = Nothing
                Dim sw As New IO.StreamWriter(sFile, False, System.Text.Encoding.Unicode)
                sw.Write(s)
                sw.Flush()
                sw.Dispose()
                sw = Nothing
                End
            End If
            KeyName = Fields(3)
            ' The job name is lower-cased. "bindpdf" must match exactly, but the later branches
            ' use InStr, so any name containing a job word matches, and the first branch in this
            ' order wins.
            Who = Fields(4).ToLower


            Dim CompParam As String
            Dim RenderDpi As Integer
            Dim TPages As Integer
            Dim Quality As Integer

            ' From here errors are ignored, so a shorter argument list or a non-numeric field
            ' leaves the variable at 0 or empty instead of stopping. Field 5 is read both as
            ' ImagesFold/CompParam and as RenderDpi, field 6 as both TPages and Quality.
            On Error Resume Next
            CompParam = Fields(5).Trim
            ImagesFold = CompParam
            RenderDpi = CInt(CompParam)
            On Error Resume Next
            TPages = CInt(Fields(6))
            Quality = TPages
            On Error Resume Next
            ' Field 7 is used only by the maketif job, as its page count.
            Dim PageCount = CInt(Fields(7))
            If Who = "bindpdf" Then
                Dim Mode As Integer
                Dim BackPage As String
                Dim HeaderText As String
                Dim ToCMYK As Boolean
                Dim ToTiff As Boolean
                Dim ToDpi As Integer

                ' In this job field 1 is read as the bind mode rather than as a source file, and
                ' fields 5 to 9 carry the back page, header text, TIFF flag, DPI and CMYK flag.
                Mode = CInt(Fields(1))
                BackPage = Fields(5)
                HeaderText = Fields(6)
                ToTiff = CBool(Fields(7))
                ToDpi = CInt(Fields(8))
                ToCMYK = CBool(Fields(9))
                BindPdf(Mode, MyAppTitle, KeyName, OutFile, BackPage, HeaderText, ToTiff, ToDpi, ToCMYK)
            ElseIf InStr(Who, "splitpdf") Then
                ' Starts the page rendering and Timer1. The loop below keeps pumping messages so
                ' timer ticks run, and it ends once Timer1_Tick saves the document and disables
                ' the timer.
                SplitAndCutPdf(sFile, OutFile, ImagesFold)
                Do
                    Application.DoEvents()
                Loop While Timer1.Enabled
            ElseIf InStr(Who, "cutpdf") Then
                CutPdf(sFile, OutFile, CompParam)
            ElseIf InStr(Who, "maketif") Then
                MakeTiff(sFile, OutFile, TPages, CompParam, PageCount)
            ElseIf InStr(Who, "gettiffpages") Then
                ' The count is first reset to 0 and written again once known; if the TIFF cannot
                ' be opened, GetTiffPages returns 0.
                SaveSetting(MyAppTitle, "Default", KeyName, 0)
                Dim Pages As Integer
                ' Passing True also writes a black-and-white preview of the first frame to Tmp.jpg
                ' in AppPath.
                Pages = GetTiffPages(sFile, True, CompParam)
                SaveSetting(MyAppTitle, "Default", KeyName, Pages)
            ElseIf InStr(Who, "splittiff") Then
                ' Here OutFile is the folder that receives the per-frame files, and CompParam
                ' names their compression.
                SplitTiffToImages(sFile, OutFile, Nothing, CompParam, False, MyAppTitle)
            ElseIf InStr(Who, "getpdfpages") Then
                ' Writes the page count under KeyName and the first page's width and height under
                ' PdfW and PdfH, then renders page 1 to Tmp.jpg at the DPI from field 5 and the
                ' quality from field 6.
                Dim res As Aspose.Pdf.Devices.Resolution
                res = New Aspose.Pdf.Devices.Resolution(RenderDpi)
                Dim jpeg As New Aspose.Pdf.Devices.JpegDevice(res, Quality)
                Dim tmpPdf As Aspose.Pdf.Document
                Dim w, h As Long
                On Error Resume Next
                tmpPdf = New Aspose.Pdf.Document(sFile)
                ' If the PDF cannot be opened, nothing is written, so the caller keeps whatever
                ' values were there before.
                If Err.Number = 0 Then
                    TPages = tmpPdf.Pages.Count
                    SaveSetting(MyAppTitle, "Default", KeyName, TPages)
                    w = tmpPdf.Pages(1).Rect.Width
                    h = tmpPdf.Pages(1).Rect.Height
                    SaveSetting(MyAppTitle, "Default", "PdfW", w)
                    SaveSetting(MyAppTitle, "Default", "PdfH", h)
                    tmpPdf.Pages(1).SendTo(jpeg, AppPath + "\Tmp.jpg")
                    tmpPdf.Dispose()
                End If
            End If
        Else
            ' With no arguments the program only beeps before ending.
            Beep()
        End If
        End
    End Sub
    ''' <summary>
    ''' Only mode 0 has steps. Each image path the caller writes under KeyName becomes a one-page
    ''' PDF in AppPath\Pdfs, numbered from 1, and the setting is cleared to ask for the next one.
    ''' The value "end" stops intake; the pages are then merged, with the back page after each one
    ''' if given, and saved as OutFile.pdf or OutFile.tiff.
    ''' </summary>
    Private Function BindPdf(ByVal Mode As Integer, ByVal AppTitle As String, ByVal KeyName As String, ByVal OutFile As String, Optional ByVal BackPage As String = "", Optional ByVal HeaderText As String = "", Optional ByVal ToTiff As Boolean = False, Optional ByVal DPI As Integer = 300, Optional ByVal ToCMYK As Boolean = False)
        Dim ImageIndex As Integer
        ImageIndex = 0
        Dim Index As Integer
        Index = 1
        Dim Height As Long
        Dim tmppdf As Aspose.Pdf.Document
        Dim bpPdf As Aspose.Pdf.Document
        Dim Width As Long
        On Error Resume Next
        ' Work files go in the Pdfs folder under the executable; each run overwrites them by
        ' number, so 0.pdf is the back page and 1.pdf onward are the images.
        Directory.CreateDirectory(AppPath & "\Pdfs")
        Select Case Mode
            Case 0
                tmppdf = New Aspose.Pdf.Document
                Dim pagePdf As Aspose.Pdf.Document
                Dim ImagePath As String
                ImagePath = ""
                ' The back page is built once as Pdfs\0.pdf, with a page exactly the pixel size of
                ' its image, and reused after every content page.
                If BackPage <> "" Then
                    bpPdf = New Aspose.Pdf.Document
                    bpPdf.Pages.Insert(1)
                    Dim bs As Aspose.Pdf.ImageStamp
                    bs = New Aspose.Pdf.ImageStamp(BackPage)
                    bs.Quality = 98
                    Width = bs.Width
                    Height = bs.Height
                    bpPdf.Pages(1).SetPageSize(Width, Height)
                    bs.SetStampId(ImageIndex + 1)
                    bpPdf.Pages(1).AddStamp(bs)
                    bs = Nothing
                    On Error Resume Next
                    bpPdf.Pages.Delete(2)
                    bpPdf.OptimizeSize = True
                    bpPdf.Optimize()
                    bpPdf.OptimizeResources()
                    On Error Resume Next
                    bpPdf.Save(AppPath & "\Pdfs\" & ImageIndex & ".pdf")
                    bpPdf.Dispose()
                    bpPdf = Nothing
                End If

                ' Polls the setting without end. An empty value means no image is ready yet. A
                ' path whose file does not exist is neither converted nor cleared, and only the
                ' value "end" leaves the loop.
                While True
                    ImagePath = GetSetting(AppTitle, "Default", KeyName, "")
                    Application.DoEvents()
                    If ImagePath <> "" Then
                        If Dir(ImagePath) <> "" Then
                            tmppdf = New Aspose.Pdf.Document
                            ImageIndex = ImageIndex + 1
                            Index = 1
                            Dim ImgStamp As Aspose.Pdf.ImageStamp
                            ImgStamp = New Aspose.Pdf.ImageStamp(ImagePath)
                            ImgStamp.Quality = 98
                            tmppdf.Pages.Insert(Index)
                            ' Width and height come from the back page when there is one,
                            ' otherwise from the first image, and every later page gets that same
                            ' size. For a 2480×3508 back page, all pages are 2480×3508.
                            If Width = 0 Then
                                Width = ImgStamp.Width
                                Height = ImgStamp.Height
                            End If
                            tmppdf.Pages(Index).SetPageSize(Width, Height)
                            ImgStamp.SetStampId(Index)
                            tmppdf.Pages(Index).AddStamp(ImgStamp)
                            ImgStamp = Nothing
                            If ((Not HeaderText = "") And 0) Then
                                Dim txt As Aspose.Pdf.TextStamp
                                txt = New Aspose.Pdf.TextStamp(HeaderText)
                                txt.Background = False
                                txt.TextState.FontSize = 40
                                txt.TextState.FontStyle = Aspose.Pdf.Text.FontStyles.Bold
                                txt.TextState.Font = Aspose.Pdf.Text.FontRepository.FindFont("Arial")
                                txt.TextState.ForegroundColor = Aspose.Pdf.Color.Red
                                txt.YIndent = Height - 100
                                txt.XIndent = ((Width - 40 * HeaderText.Length) / 2)
                                tmppdf.Pages(Index).AddStamp(txt)
                            End If
                            tmppdf.Save(AppPath & "\Pdfs\" & ImageIndex & ".pdf", Aspose.Pdf.SaveFormat.Pdf)
                            tmppdf.Dispose()
                            tmppdf = Nothing
                            Application.DoEvents()
                            ' Clearing the setting is the signal to the caller that this image is
                            ' done and the next path may be written.
                            SaveSetting(AppTitle, "Default", KeyName, "")
                        End If
                        If ImagePath = "end" Then
                            Exit While
                        End If
                    End If
                End While
                Dim sPDF As Aspose.Pdf.Document
                sPDF = New Aspose.Pdf.Document
                Dim bdPDF As Aspose.Pdf.Document
                If BackPage <> "" Then
                    bdPDF = New Aspose.Pdf.Document(AppPath & "\Pdfs\0.pdf")
                End If
                ' Merge order with a back page and three images is 1, back, 2, back, 3, back;
                ' without one, simply 1, 2, 3.
                For i = 1 To ImageIndex
                    sFile = AppPath & "\Pdfs\" & i & ".pdf"
                    pagePdf = New Aspose.Pdf.Document(sFile)
                    If BackPage <> "" Then
                        sPDF.Pages.Add(pagePdf.Pages)
                        sPDF.Pages.Add(bdPDF.Pages)
                    Else
                        sPDF.Pages.Add(pagePdf.Pages)
                    End If
                    Application.DoEvents()
                Next
                sPDF.OptimizeSize = True
                sPDF.Optimize()
                sPDF.OptimizeResources()
                Dim sp As MsgBoxResult
                ' The extension is added here, so OutFile is passed without one.
                If Not ToTiff Then
                    Do
                        On Error Resume Next
                        sPDF.Save(OutFile & ".pdf", Aspose.Pdf.SaveFormat.Pdf)
                        ' On error 61 the user gets a retry/cancel prompt about freeing disk space
                        ' on the output drive, whose letter is taken from OutFile; any other
                        ' result, success included, leaves the loop.
                        If Err.Number = 61 Then
                            sp = MsgBox(Strings.Left(OutFile, 1) + "盘空间不足，请释放磁盘空间之后重试保存！", MsgBoxStyle.RetryCancel + MsgBoxStyle.Critical, "消息")
                        Else
                            Exit Do
                        End If
                    Loop While sp = MsgBoxResult.Retry
                ElseIf ToTiff Then
                    Dim rs As Aspose.Pdf.Devices.Resolution
                    Dim tifD As Aspose.Pdf.Devices.TiffSettings
                    Dim td As Aspose.Pdf.Devices.TiffDevice
                    ' The TIFF is rendered at the DPI from field 8, LZW-compressed, 24 bits per
                    ' pixel, with blank pages kept.
                    rs = New Aspose.Pdf.Devices.Resolution(DPI)
                    tifD = New Aspose.Pdf.Devices.TiffSettings()
                    tifD.Compression = Aspose.Pdf.Devices.CompressionType.LZW
                    tifD.Depth = Aspose.Pdf.Devices.ColorDepth.Format24bpp
                    tifD.SkipBlankPages = False
                    tifD.Shape = Aspose.Pdf.Devices.ShapeType.None
                    td = New Aspose.Pdf.Devices.TiffDevice(rs, tifD)
                    Dim tp As MsgBoxResult
                    Do

                        On Error Resume Next
                        td.Process(sPDF, OutFile & ".tiff")
                        If Err.Number = 61 Then
                            tp = MsgBox(Strings.Left(OutFile, 1) + "盘空间不足，请释放磁盘空间之后重试保存！", MsgBoxStyle.RetryCancel + MsgBoxStyle.Critical, "消息")
                        Else
                            Exit Do
                        End If
                    Loop While tp = MsgBoxResult.Retry

                End If
                pagePdf.Dispose()
                pagePdf = Nothing
                bdPDF.Dispose()
                bdPDF = Nothing
                sPDF.Dispose()
                sPDF = Nothing
                bpPdf.Dispose()
                bpPdf = Nothing
                ' A final empty value tells the caller the bind job has finished.
                SaveSetting(AppTitle, "Default", KeyName, "")
            Case 1

        End Select

    End Function
    ''' <summary>
    ''' Param is "left|top|right|bottom", each a percentage of page size to trim. Every page gets a
    ''' new CropBox, "i/PageCount" progress is written after each page, and the document is saved to
    ''' OutFile exactly as named.
    ''' </summary>
    Private Function CutPdf(ByVal sFile As String, ByVal OutFile As String, ByVal Param As String)
        Dim x() As String
        Dim p As Aspose.Pdf.Document
        p = New Aspose.Pdf.Document(sFile)
        x = Param.Split("|")
        Dim Fv As Integer
        Dim i As Integer
        Dim PageCount As Integer
        PageCount = p.Pages.Count
        Dim Wh As Integer
        Dim rect As Aspose.Pdf.Rectangle
        For i = 1 To PageCount
            Wh = p.Pages(i).Rect.Width
            Fv = p.Pages(i).Rect.Height
            Dim Lh, Rh As Integer
            Dim Lv As Integer
            Dim Rv As Short
            ' Example: a 600×800 page with "10|5|10|5" gives Lh 60, Lv 40, Rh 60, Rv 40. The kept
            ' size becomes 480×720, and the box runs from (60, 40) to (540, 760); PDF y grows
            ' upward, so the top margin is taken from the height.
            Lh = (x(0) / 100 * Wh)
            Lv = (x(1) / 100 * Fv)
            Rh = (x(2) / 100 * Wh)
            Rv = (x(3) / 100 * Fv)
            Rh = Wh - Lh - Rh
            Rv = Fv - Lv - Rv
            rect = New Aspose.Pdf.Rectangle(Lh, Fv - Lv - Rv, Lh + Rh, Fv - Lv)
            p.Pages(i).CropBox = rect
            SaveSetting(MyAppTitle, "Default", KeyName, i & "/" & PageCount)
            Application.DoEvents()
            ' Without VLD the loop stops after page 10; any later pages are saved uncropped.
            If Not MyVLD And i >= 10 Then
                Exit For
            End If
        Next
        Dim sp As MsgBoxResult
        Do
            On Error Resume Next
            ' Same error-61 retry prompt as the other save loops.
            p.Save(OutFile)
            If Err.Number = 61 Then
                sp = MsgBox(Strings.Left(OutFile, 1) + "盘空间不足，请释放空间后重试保存！", MsgBoxStyle.RetryCancel + MsgBoxStyle.Critical, "消息")
            Else
                Exit Do
            End If
        Loop While sp = MsgBoxResult.Retry
        p.Dispose()
        p = Nothing
    End Function
    ''' <summary>
    ''' Renders each page to a 72 DPI, quality 90 JPEG named 0001.jpg, 0002.jpg and so on in
    ''' ImagesFold, for at most 10 pages without VLD. The document stays open in the Pdf field so
    ''' Timer1_Tick can stamp the returned "A" images onto the same pages.
    ''' </summary>
    Private Function SplitAndCutPdf(ByVal sFile As String, ByVal OutFile As String, ByVal ImagesFold As String)
        Pdf = New Aspose.Pdf.Document(sFile)
        PdfPages = Pdf.Pages.Count
        Dim jpeg As Aspose.Pdf.Devices.JpegDevice
        Dim res As Aspose.Pdf.Devices.Resolution
        res = New Aspose.Pdf.Devices.Resolution(72)
        jpeg = New Aspose.Pdf.Devices.JpegDevice(res, 90)
        Dim i As Integer
        Dim VLDMe As Boolean
        VLDMe = GetSetting(MyAppTitle, "Default", "VLDMe") = "1"
        If Not VLDMe And (PdfPages > 10) Then
            PdfPages = 10
        End If
        ' The timer starts before rendering, so its ticks run inside the DoEvents calls of this
        ' loop and of the wait loop in Form1_Load.
        Timer1.Enabled = True
        For i = 1 To PdfPages
            Pdf.Pages(i).SendTo(jpeg, ImagesFold & "\" & Format(i, "0000") & ".jpg")
            Application.DoEvents()
        Next

    End Function
    ''' <summary>
    ''' NameDigits is the digit count of the image file names and TPages the number of pages;
    ''' Form1_Load passes fields 6 and 7 for them.
    ''' </summary>
    Private Function MakeTiff(ByVal InFold As String, ByVal OutFile As String, ByVal NameDigits As Integer, ByVal Comp As String, ByVal TPages As Integer)
        ' For page n it waits until the number under KeyName reaches n and the matching JPEG
        ' exists, then adds a page sized to the image with the image stamped at the origin.
        ' Finally it saves Tmp.pdf in AppPath, converts it to a 72 DPI TIFF and deletes it.
        Dim sPdf As New Aspose.Pdf.Document
        Dim convert As Aspose.Pdf.Facades.PdfConverter
        convert = New Aspose.Pdf.Facades.PdfConverter
        Dim n As Integer
        Dim str As String
        Dim tp As Integer
        Do
            On Error Resume Next
            n = n + 1
            Do
                On Error Resume Next
                ' The caller announces how many images are ready through this setting. A value
                ' that fails to convert leaves tp unchanged, so the wait simply continues.
                tp = CInt(GetSetting(MyAppTitle, "Default", KeyName, 0))
                Application.DoEvents()
            Loop While n > tp
            On Error Resume Next
            ' With NameDigits = 4 and n = 7 the name becomes 0007.jpg.
            str = "00000000000000000000000000" & n
            On Error Resume Next
            ' Right keeps the last NameDigits characters of the zero-padded number, so up to 26
            ' digits of padding are available.
            str = Strings.Right(str, NameDigits)
            On Error Resume Next
            ' Exactly one page is added per pass, so page n is the one just added.
            sPdf.Pages.Add()
            On Error Resume Next
            str = InFold & "\" & str & ".jpg"
            ' Waits for the image file itself too, because the setting can move ahead of the file
            ' appearing.
            Do
                Application.DoEvents()
            Loop While Dir(str) = ""
            On Error Resume Next
            Dim imstamp As Aspose.Pdf.Stamp
            imstamp = New Aspose.Pdf.ImageStamp(str)
            imstamp.XIndent = 0
            imstamp.YIndent = 0
            On Error Resume Next
            imstamp.SetStampId(n)
            On Error Resume Next
            sPdf.Pages(n).SetPageSize(imstamp.Width, imstamp.Height)
            On Error Resume Next
            sPdf.Pages(n).AddStamp(imstamp)
            imstamp = Nothing
            Application.DoEvents()
            On Error Resume Next
            ' The test runs after the page is added, so without VLD eleven pages are built (n
            ' reaches 11).
            If Not MyVLD And n > 10 Then
                Exit Do
            End If
        Loop Until n >= TPages
        sPdf.OptimizeSize = True
        sPdf.Optimize()
        sPdf.OptimizeResources()
        On Error Resume Next
        sPdf.Save(AppPath & "\Tmp.pdf", Aspose.Pdf.SaveFormat.Pdf)
        On Error Resume Next
        sPdf.Dispose()
        On Error Resume Next
        sPdf = Nothing
        On Error Resume Next
        convert.BindPdf(AppPath & "\Tmp.pdf")
        convert.Resolution = New Aspose.Pdf.Devices.Resolution(72)
        Dim sp As MsgBoxResult
        Do
            ' Comp is matched case-insensitively; a value other than these five converts nothing
            ' and writes no TIFF.
            If Comp.ToLower = "none" Then
                On Error Resume Next
                convert.SaveAsTIFF(OutFile, Aspose.Pdf.Devices.CompressionType.None)
            ElseIf Comp.ToLower = "lzw" Then
                On Error Resume Next
                convert.SaveAsTIFF(OutFile, Aspose.Pdf.Devices.CompressionType.LZW)
            ElseIf Comp.ToLower = "rle" Then
                On Error Resume Next
                convert.SaveAsTIFF(OutFile, Aspose.Pdf.Devices.CompressionType.RLE)
            ElseIf Comp.ToLower = "ccitt3" Then
                On Error Resume Next
                convert.SaveAsTIFF(OutFile, Aspose.Pdf.Devices.CompressionType.CCITT3)
            ElseIf Comp.ToLower = "ccitt4" Then
                On Error Resume Next
                convert.SaveAsTIFF(OutFile, Aspose.Pdf.Devices.CompressionType.CCITT4)
            End If
            If Err.Number = 61 Then
                sp = MsgBox(Strings.Left(OutFile, 1) + "盘空间不足，需立即释放空间后重试保存！", MsgBoxStyle.RetryCancel + MsgBoxStyle.Critical, "消息")
            Else
                Exit Do
            End If
        Loop While sp = MsgBoxResult.Retry
        convert.Dispose()
        convert = Nothing
        On Error Resume Next
        Kill(AppPath & "\Tmp.pdf")
    End Function
    Private Function SaveAsTiff(ByVal sFile As String, ByVal OutFile As String, ByVal Pages As Integer, Optional ByVal CompParam As String = "none") As Integer
        CompParam = LCase(CompParam)
        Dim img As Image

        Using tifPara As New System.Drawing.Imaging.EncoderParameters(1)
            Dim tifCodecInfo As ImageCodecInfo = GetTiffCodec()
            Dim i As Integer, sd As String

            Select Case CompParam
                Case "cmyk"
                    tifPara.Param(0) = New System.Drawing.Imaging.EncoderParameter(Encoder.Compression, System.Drawing.Imaging.EncoderValue.ColorTypeCMYK)
                Case "ccitt3"
                    tifPara.Param(0) = New System.Drawing.Imaging.EncoderParameter(Encoder.Compression, System.Drawing.Imaging.EncoderValue.CompressionCCITT3)
                Case "ccitt4"
                    tifPara.Param(0) = New System.Drawing.Imaging.EncoderParameter(Encoder.Compression, System.Drawing.Imaging.EncoderValue.CompressionCCITT4)
                Case "lzw"
                    tifPara.Param(0) = New System.Drawing.Imaging.EncoderParameter(Encoder.Compression, System.Drawing.Imaging.EncoderValue.CompressionLZW)
                Case "rle"
                    tifPara.Param(0) = New System.Drawing.Imaging.EncoderParameter(Encoder.Compression, System.Drawing.Imaging.EncoderValue.CompressionRle)
                Case "none"
                    tifPara.Param(0) = New System.Drawing.Imaging.EncoderParameter(Encoder.Compression, System.Drawing.Imaging.EncoderValue.CompressionNone)
            End Select
            Dim sr As StreamReader
            sr = New StreamReader(sFile, System.Text.Encoding.Default, True)
            Dim s As String
            i = 0
            Do While Not sr.EndOfStream()
                s = sr.ReadLine().Trim
                i = i + 1
                sd = Math.Round((i * 100) / Pages, 3) & "%"
                SaveSetting(MyAppTitle, "Default", KeyName, sd)
                If Dir(s) <> "" Then
                    img = Image.FromFile(s)
                    If TiffSrc Is Nothing Then
                        ' The first image is cloned so img can be disposed, releasing the lock
                        ' Image.FromFile keeps on its file; later images are added as extra
                        ' frames, and a frame that fails is left out.
                        TiffSrc = img.Clone
                    Else
                        Try
                            TiffSrc.SaveAdd(img, tifPara)
                        Catch ex As Exception

                        End Try
                    End If
                    img.Dispose()
                End If
                Application.DoEvents()
            Loop
            sr.Dispose()

            ' Any save exception brings up a retry/cancel prompt; Retry tries again and Cancel
            ' gives up without a file.
            Do
                Try
                    TiffSrc.Save(OutFile, ImageFormat.Tiff)
                    Exit Do
                Catch ex As Exception
                    Dim sp As MsgBoxResult
                    sp = MsgBox("本机内存不足！请释放系统盘空间后重试保存图像！", MsgBoxStyle.RetryCancel + MsgBoxStyle.Critical, "消息")
                    If sp = MsgBoxResult.Retry Then
                        Continue Do
                    Else
                        Exit Do
                    End If
                End Try
            Loop
            TiffSrc.Dispose()

        End Using
    End Function
    ''' <summary>
    ''' Counts page frames of the TIFF and, when asked, writes a first-frame preview into AppPath.
    ''' Any load failure is swallowed, and the function returns 0.
    ''' </summary>
    Private Function GetTiffPages(ByVal sFile As String, Optional ByVal GetPreImage As Boolean = True, Optional ByVal CompParam As String = "none") As Integer
        Using tifPara As New System.Drawing.Imaging.EncoderParameters(1)
            Dim tifCodecInfo As ImageCodecInfo = GetTiffCodec()
            tifPara.Param(0) = New System.Drawing.Imaging.EncoderParameter(Encoder.Compression, System.Drawing.Imaging.EncoderValue.CompressionLZW)
            Dim Pages As Integer
            Dim T As Image
            Try
                T = Image.FromFile(sFile)
                Pages = T.GetFrameCount(FrameDimension.Page)
                If GetPreImage Then
                    SplitTiffToImages(sFile, AppPath, T, CompParam, True, MyAppTitle)
                End If
            Catch

            End Try
            If T IsNot Nothing Then
                T.Dispose()
            End If
            Return Pages
        End Using
    End Function
    ''' <summary>
    ''' Each page frame is reduced to 1 bit per pixel by cvt and written with the TIFF encoder and
    ''' the chosen compression under a .jpg name (0001.jpg for frame 0). The current page number
    ''' goes to "PageIndexProg". In preview mode only frame 0 is written, to Tmp.jpg.
    ''' </summary>
    Private Shared Sub SplitTiffToImages(ByVal sFile As String, ByVal OutPath As String, Optional ByVal TifImg As Image = Nothing, Optional ByVal CompParam As String = "none", Optional ByVal GetPreImg As Boolean = False, Optional ByVal MyAppTitle As String = "", Optional ByVal CutStr As String = "")

        ' Without VLD the loop ends once index 10 is done, so eleven frames are written.
        Dim VLDMe As Boolean = GetSetting(MyAppTitle, "Default", "VLDMe") = "1"

        Using tifPara As New System.Drawing.Imaging.EncoderParameters(1)
            Dim tifCodecInfo As ImageCodecInfo = GetTiffCodec()
            ' CompParam is matched case-sensitively here, unlike SaveAsTiff, which lower-cases it
            ' first.
            Select Case CompParam
                Case "cmyk"
                    tifPara.Param(0) = New System.Drawing.Imaging.EncoderParameter(Encoder.Compression, System.Drawing.Imaging.EncoderValue.ColorTypeCMYK)
                Case "ccitt3"
                    tifPara.Param(0) = New System.Drawing.Imaging.EncoderParameter(Encoder.Compression, System.Drawing.Imaging.EncoderValue.CompressionCCITT3)
                Case "ccitt4"
                    tifPara.Param(0) = New System.Drawing.Imaging.EncoderParameter(Encoder.Compression, System.Drawing.Imaging.EncoderValue.CompressionCCITT4)
                Case "lzw"
                    tifPara.Param(0) = New System.Drawing.Imaging.EncoderParameter(Encoder.Compression, System.Drawing.Imaging.EncoderValue.CompressionLZW)
                Case "rle"
                    tifPara.Param(0) = New System.Drawing.Imaging.EncoderParameter(Encoder.Compression, System.Drawing.Imaging.EncoderValue.CompressionRle)
                Case "none"
                    tifPara.Param(0) = New System.Drawing.Imaging.EncoderParameter(Encoder.Compression, System.Drawing.Imaging.EncoderValue.CompressionNone)
            End Select
            Dim iSize As Double
            Dim T As Image = Nothing
            If GetPreImg Then
                ' Preview mode uses the image GetTiffPages already opened instead of opening the
                ' file again.
                T = TifImg
            Else
                Try
                    T = Image.FromFile(sFile)
                Catch
                End Try
            End If
            Dim PageIndex As Integer, x As Integer
            For PageIndex = 0 To T.GetFrameCount(FrameDimension.Page) - 1
                SaveSetting(MyAppTitle, "Default", "PageIndexProg", PageIndex + 1)
                T.SelectActiveFrame(FrameDimension.Page, PageIndex)
                Dim img As Bitmap
                x = 0
                ' Up to four attempts (x from 0 to 3) per page; a page counts as done once its
                ' file exists with a length above zero.
                Do
                    Dim pg As New Bitmap(T)
                    img = cvt(pg)
                    pg.Dispose()
                    If GetPreImg Then
                        img.Save(OutPath & "\Tmp.jpg", tifCodecInfo, tifPara)
                        Exit Do
                    Else
                        Try
                            img.Save(OutPath & "\" & Format(PageIndex + 1, "0000") & ".jpg", tifCodecInfo, tifPara)
                            iSize = 0
                            iSize = FileLen(OutPath & "\" & Format(PageIndex + 1, "0000") & ".jpg")
                            If iSize > 0 Then
                                Exit Do
                            End If
                        Catch
                        End Try
                    End If
                    img.Dispose()
                    x = x + 1
                Loop While x <= 3
                img.Dispose()
                If GetPreImg Then
                    Exit For
                End If
                If (Not VLDMe And PageIndex >= 10) Then
                    Exit For
                End If
            Next
            ' This also disposes the image passed in as TifImg.
            T.Dispose()
        End Using
    End Sub
    ''' <summary>
    ''' Returns a new 1-bit image. A pixel becomes white when blue, green and red add up to more
    ''' than 500, and bits are packed eight per byte with the leftmost pixel in the high bit.
    ''' Example: (200, 200, 200) sums to 600 and sets its bit; (150, 150, 150) sums to 450 and stays
    ''' black.
    ''' </summary>
    Private Shared Function cvt(ByVal oriBmp As Bitmap) As Bitmap
        Dim srcBmp As Bitmap = Nothing
        Dim srcBitmapData As BitmapData

        Dim newBmp As Bitmap

        Dim destBitmapData As BitmapData

        ' Redrawing into a 32-bit ARGB copy ensures every pixel below is four bytes in blue,
        ' green, red, alpha order.
        If oriBmp.PixelFormat <> PixelFormat.Format32bppArgb Then
            '检查图片的颜色格式是否是32位ARGB,如果不是,就进行转换

            srcBmp = New Bitmap(oriBmp.Width, oriBmp.Height, PixelFormat.Format32bppArgb)
            srcBmp.SetResolution(oriBmp.HorizontalResolution, oriBmp.VerticalResolution)

            Dim g As Graphics = Graphics.FromImage(srcBmp)
            g.DrawImageUnscaled(oriBmp, 0, 0)
            g.Dispose()
        Else
            srcBmp = oriBmp
        End If

        srcBitmapData = srcBmp.LockBits(New Rectangle(0, 0, srcBmp.Width, srcBmp.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)

        ' Stride can include padding past width×4, which is why each row starts at y×Stride rather
        ' than a running offset.
        Dim srcLen As Integer = srcBitmapData.Stride * srcBitmapData.Height
        Dim srcRGBAValues As Byte() = New Byte(srcLen - 1) {}

        System.Runtime.InteropServices.Marshal.Copy(srcBitmapData.Scan0, srcRGBAValues, 0, srcLen)
        srcBmp.UnlockBits(srcBitmapData)
        newBmp = New Bitmap(srcBmp.Width, srcBmp.Height, PixelFormat.Format1bppIndexed)
        destBitmapData = newBmp.LockBits(New Rectangle(0, 0, newBmp.Width, newBmp.Height), ImageLockMode.WriteOnly, PixelFormat.Format1bppIndexed)

        '新图的大小
        Dim destLen As Integer = destBitmapData.Stride * destBitmapData.Height
        'dest 的位数组
        Dim destRGBAValues As Byte() = New Byte(destLen - 1) {}
        '设置索引
        Dim srcIndex As Integer = 0, destIndex As Integer = 0, gray As Integer = 0
        Dim temp As Byte = 0, threshold As Integer = 128
        Dim bmpHeight As Integer = srcBmp.Height, bmpWidth As Integer = srcBmp.Width
        For y As Integer = 0 To bmpHeight - 1
            srcIndex = y * srcBitmapData.Stride
            destIndex = y * destBitmapData.Stride
            temp = 0
            ' threshold is the bit mask for the current pixel, starting at 128 and halving down to
            ' 1 before the byte is stored.
            threshold = 128
            '8位一个新的字节
            For x As Integer = 0 To bmpWidth - 1
                gray = CInt(srcRGBAValues(srcIndex)) + CInt(srcRGBAValues(srcIndex + 1)) + CInt(srcRGBAValues(srcIndex + 2))
                '注意第一，二，三个数组是蓝绿红 后面保留做阿尔法值
                If gray > 500 Then
                    temp += CByte(threshold)
                End If
                If threshold = 1 Then
                    destRGBAValues(destIndex) = temp
                    '重新计算
                    destIndex += 1
                    temp = 0
                    threshold = 128
                Else
                    threshold = threshold >> 1
                End If
                srcIndex += 4
            Next
            ' Stores a partly filled last byte when the width is not a multiple of 8. For width
            ' 10, the second byte holds bits 128 and 64 and is written because threshold has
            ' dropped to 32.
            If threshold <> 128 Then
                destRGBAValues(destIndex) = temp
            End If
        Next
        System.Runtime.InteropServices.Marshal.Copy(destRGBAValues, 0, destBitmapData.Scan0, destLen)
        newBmp.UnlockBits(destBitmapData)
        ' Only the converted copy is disposed; the caller's bitmap is left to the caller.
        If srcBmp IsNot oriBmp Then srcBmp.Dispose()
        Return newBmp
    End Function
    ''' <summary>
    ''' Returns the installed encoder whose description is exactly "TIFF", or Nothing when there is
    ''' none.
    ''' </summary>
    Private Shared Function GetTiffCodec() As ImageCodecInfo
        Dim CodecInfos As ImageCodecInfo() = ImageCodecInfo.GetImageEncoders()
        Dim CodecInfo As ImageCodecInfo
        For Each CodecInfo In CodecInfos
            If CodecInfo.FormatDescription.Equals("TIFF") Then
                Return CodecInfo
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Timer1.Tag holds the page number n being waited for. When the file A{n}.jpg exists and the
    ''' setting under KeyName equals n, the image is stamped onto page n, the file is deleted,
    ''' "n/PdfPages" is written, and Tag moves on.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim n As Integer
        n = Val(Timer1.Tag)
        Dim n0 As Integer
        n0 = 0
        Dim s As String
        s = ImagesFold & "\" & "A" & Format(n, "0000") & ".jpg"
        n0 = Val(GetSetting(MyAppTitle, "Default", KeyName, 0))
        Dim tmpStamp As Aspose.Pdf.Stamp
        If (Dir(s) <> "") And (n0 = n) Then
            Do
                On Error Resume Next
                ' Repeats until the image loads without an error.
                tmpStamp = New Aspose.Pdf.ImageStamp(s)
            Loop While Err.Number <> 0
            tmpStamp.XIndent = 0
            tmpStamp.YIndent = 0
            Pdf.Pages(n).SetPageSize(tmpStamp.Width, tmpStamp.Height)
            Pdf.Pages(n).AddStamp(tmpStamp)
            tmpStamp = Nothing
            On Error Resume Next
            Kill(s)
            s = ImagesFold & "\" & "A" & Format(n, "0000") & ".jpg"
            On Error Resume Next
            Kill(s)
            SaveSetting(MyAppTitle, "Default", KeyName, n & "/" & PdfPages)
            Timer1.Tag = Val(Timer1.Tag) + 1
        End If
        ' Uses the n read at the start of the tick. With PdfPages 3, the tick that stamps page 3
        ' raises Tag to 4, and the next tick saves to OutFile and disables the timer, which ends
        ' the wait loop in Form1_Load.
        If n > PdfPages Then
            Dim sp As MsgBoxResult
            Do
                On Error Resume Next
                Pdf.Save(OutFile)
                If Err.Number = 61 Then
                    sp = MsgBox(Strings.Left(OutFile, 1) + "盘空间不足，请释放空间后重试保存！", MsgBoxStyle.RetryCancel + MsgBoxStyle.Critical, "消息")
                Else
                    Exit Do
                End If
            Loop While sp = MsgBoxResult.Retry
            Pdf.Dispose()
            Pdf = Nothing
            Timer1.Enabled = False
        End If
    End Sub
End Class
