' A small replacement of the Aspose.Pdf members that YCImgTool's Form1.vb calls: a PDF document
' and its pages, opened, edited, rendered and saved through PDFium. Files are read and written
' with managed streams only, so MONO_IOMAP maps the paths that Form1 joins with "\".
Imports Aspose.Pdf.Pdfium

Namespace Aspose.Pdf
    Public Enum SaveFormat
        Pdf
    End Enum

    Public Class Color
        Public Shared ReadOnly Property Red As New Color
    End Class

    Public Class Rectangle
        Friend ReadOnly Llx, Lly, Urx, Ury As Double

        Public Sub New(ByVal llx As Double, ByVal lly As Double, ByVal urx As Double, ByVal ury As Double)
            Me.Llx = llx : Me.Lly = lly : Me.Urx = urx : Me.Ury = ury
        End Sub

        Public ReadOnly Property Width As Double
            Get
                Return Urx - Llx
            End Get
        End Property

        Public ReadOnly Property Height As Double
            Get
                Return Ury - Lly
            End Get
        End Property
    End Class

    Public Class Document
        Implements IDisposable
        Friend Handle As IntPtr
        Private Data As GCHandle
        Public Property OptimizeSize As Boolean

        Public Sub New()
            Handle = FPDF_CreateNewDocument()
        End Sub

        ''' <summary>Throws when the file can't be read as a PDF.</summary>
        Public Sub New(ByVal fileName As String)
            Dim bytes = File.ReadAllBytes(fileName)
            ' PDFium keeps reading the bytes while the document is open.
            Data = GCHandle.Alloc(bytes, GCHandleType.Pinned)
            Handle = FPDF_LoadMemDocument(Data.AddrOfPinnedObject(), bytes.Length, Nothing)
            If Handle = IntPtr.Zero Then
                Data.Free()
                ' A file that isn't a PDF gives an IOException here, where Aspose throws its own
                ' InvalidPdfFileFormatException.
                Throw New IOException(fileName & " is not a PDF document")
            End If
        End Sub

        Public ReadOnly Property Pages As PageCollection
            Get
                Return New PageCollection(Me)
            End Get
        End Property

        ' PDFium already stores images compressed and writes only the objects in use.
        Public Sub Optimize()
        End Sub

        ''' <summary>
        ''' Does nothing, like Optimize, whereas Aspose's OptimizeResources removes unused objects
        ''' and merges duplicate resources before the next save.
        ''' </summary>
        Public Sub OptimizeResources()
        End Sub

        Public Sub Save(ByVal fileName As String, Optional ByVal format As SaveFormat = SaveFormat.Pdf)
            Using fs As New FileStream(fileName, FileMode.Create)
                Dim buffer(0) As Byte
                Dim writer As New FileWrite With {.Version = 1, .Write = Function(self, data, size)
                                                                            If buffer.Length < CInt(size) Then ReDim buffer(CInt(size) - 1)
                                                                            Marshal.Copy(data, buffer, 0, CInt(size))
                                                                            fs.Write(buffer, 0, CInt(size))
                                                                            Return 1
                                                                        End Function}
                If FPDF_SaveAsCopy(Handle, writer, UIntPtr.Zero) = 0 Then Throw New IOException("Cannot save " & fileName)
                GC.KeepAlive(writer.Write)
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Handle = IntPtr.Zero Then Return
            FPDF_CloseDocument(Handle)
            Handle = IntPtr.Zero
            If Data.IsAllocated Then Data.Free()
        End Sub
    End Class

    Public Class PageCollection
        Private ReadOnly Doc As Document

        Friend Sub New(ByVal doc As Document)
            Me.Doc = doc
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return FPDF_GetPageCount(Doc.Handle)
            End Get
        End Property

        ''' <summary>Pages are numbered from 1.</summary>
        Default Public ReadOnly Property Item(ByVal index As Integer) As Page
            Get
                If index < 1 Or index > Count Then Throw New IndexOutOfRangeException()
                Return New Page(Doc, index - 1)
            End Get
        End Property

        ''' <summary>Puts a new blank A4 page at position index.</summary>
        Public Sub Insert(ByVal index As Integer)
            ' The new page is closed at once and nothing is returned, while Aspose's Pages.Insert
            ' and Pages.Add hand the new Page back to the caller.
            FPDF_ClosePage(FPDFPage_New(Doc.Handle, index - 1, 595, 842))
        End Sub

        Public Sub Add()
            Insert(Count + 1)
        End Sub

        ''' <summary>Appends copies of all the pages of another document.</summary>
        Public Sub Add(ByVal pages As PageCollection)
            If FPDF_ImportPages(Doc.Handle, pages.Doc.Handle, Nothing, Count) = 0 Then Throw New InvalidOperationException("Cannot import pages")
        End Sub

        Public Sub Delete(ByVal index As Integer)
            FPDFPage_Delete(Doc.Handle, index - 1)
        End Sub
    End Class

    Public Class Page
        Private ReadOnly Doc As Document
        Private ReadOnly Index As Integer

        Friend Sub New(ByVal doc As Document, ByVal index As Integer)
            Me.Doc = doc
            Me.Index = index
        End Sub

        ''' <summary>Loads the page, hands it to work, and closes it again.</summary>
        Private Function Use(Of T)(ByVal work As Func(Of IntPtr, T)) As T
            Dim handle = FPDF_LoadPage(Doc.Handle, Index)
            Try
                Return work(handle)
            Finally
                FPDF_ClosePage(handle)
            End Try
        End Function

        ''' <summary>The visible page (its crop box) in points.</summary>
        Public ReadOnly Property Rect As Rectangle
            Get
                Return Use(Function(p) New Rectangle(0, 0, FPDF_GetPageWidthF(p), FPDF_GetPageHeightF(p)))
            End Get
        End Property

        Public WriteOnly Property CropBox As Rectangle
            Set(ByVal r As Rectangle)
                Use(Function(p)
                        FPDFPage_SetCropBox(p, r.Llx, r.Lly, r.Urx, r.Ury)
                        Return 0
                    End Function)
            End Set
        End Property

        Public Sub SetPageSize(ByVal width As Double, ByVal height As Double)
            Use(Function(p)
                    FPDFPage_SetMediaBox(p, 0, 0, width, height)
                    FPDFPage_SetCropBox(p, 0, 0, width, height)
                    Return 0
                End Function)
        End Sub

        ''' <summary>Draws an ImageStamp's image at (XIndent, YIndent), Width by Height points.</summary>
        Public Sub AddStamp(ByVal stamp As Stamp)
            Dim img = TryCast(stamp, ImageStamp)
            ' Any other stamp, such as a TextStamp, is dropped without error, and Background and
            ' Quality are never read. Aspose draws text stamps too and puts a Background stamp
            ' behind the page content.
            If img Is Nothing Then Return
            Dim bits = img.Image.LockBits(New System.Drawing.Rectangle(0, 0, img.Image.Width, img.Image.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppRgb)
            ' 3 is PDFium's FPDFBitmap_BGRx, the layout of Format32bppRgb.
            Dim bitmap = FPDFBitmap_CreateEx(bits.Width, bits.Height, 3, bits.Scan0, bits.Stride)
            Try
                Use(Function(p)
                        Dim obj = FPDFPageObj_NewImageObj(Doc.Handle)
                        FPDFImageObj_SetBitmap(IntPtr.Zero, 0, obj, bitmap)
                        FPDFImageObj_SetMatrix(obj, stamp.Width, 0, 0, stamp.Height, stamp.XIndent, stamp.YIndent)
                        FPDFPage_InsertObject(p, obj)
                        Return FPDFPage_GenerateContent(p)
                    End Function)
            Finally
                FPDFBitmap_Destroy(bitmap)
                img.Image.UnlockBits(bits)
            End Try
        End Sub

        Public Sub SendTo(ByVal device As Devices.JpegDevice, ByVal fileName As String)
            device.Process(Me, fileName)
        End Sub

        ''' <summary>The page rendered on white at dpi, one pixel for each 72nd of an inch at 72.</summary>
        Friend Function Render(ByVal dpi As Integer) As Bitmap
            Return Use(Function(p)
                           Dim w = CInt(FPDF_GetPageWidthF(p) * dpi / 72), h = CInt(FPDF_GetPageHeightF(p) * dpi / 72)
                           Dim bitmap = FPDFBitmap_Create(w, h, 0)
                           FPDFBitmap_FillRect(bitmap, 0, 0, w, h, &HFFFFFFFFUI)
                           FPDF_RenderPageBitmap(bitmap, p, 0, 0, w, h, 0, 0)
                           Try
                               Using view As New Bitmap(w, h, FPDFBitmap_GetStride(bitmap), PixelFormat.Format32bppRgb, FPDFBitmap_GetBuffer(bitmap))
                                   Return New Bitmap(view)
                               End Using
                           Finally
                               FPDFBitmap_Destroy(bitmap)
                           End Try
                       End Function)
        End Function
    End Class
End Namespace
