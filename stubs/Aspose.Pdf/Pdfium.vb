' A small replacement of the Aspose.Pdf members that YCImgTool's Form1.vb calls: the PDFium
' functions it hands on to (libpdfium.so from the bblanchon.PDFium.Linux package).
Namespace Aspose.Pdf
    Friend NotInheritable Class Pdfium
        <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
        Friend Delegate Function WriteBlock(ByVal self As IntPtr, ByVal data As IntPtr, ByVal size As UIntPtr) As Integer

        <StructLayout(LayoutKind.Sequential)>
        Friend Structure FileWrite
            Public Version As Integer
            Public Write As WriteBlock
        End Structure

        Shared Sub New()
            FPDF_InitLibrary()
        End Sub

        <DllImport("pdfium")> Private Shared Sub FPDF_InitLibrary()
        End Sub
        <DllImport("pdfium")> Friend Shared Function FPDF_CreateNewDocument() As IntPtr
        End Function
        <DllImport("pdfium")> Friend Shared Function FPDF_LoadMemDocument(ByVal data As IntPtr, ByVal size As Integer, ByVal password As String) As IntPtr
        End Function
        <DllImport("pdfium")> Friend Shared Sub FPDF_CloseDocument(ByVal doc As IntPtr)
        End Sub
        <DllImport("pdfium")> Friend Shared Function FPDF_SaveAsCopy(ByVal doc As IntPtr, ByRef writer As FileWrite, ByVal flags As UIntPtr) As Integer
        End Function
        <DllImport("pdfium")> Friend Shared Function FPDF_GetPageCount(ByVal doc As IntPtr) As Integer
        End Function
        <DllImport("pdfium")> Friend Shared Function FPDF_ImportPages(ByVal dest As IntPtr, ByVal src As IntPtr, ByVal range As String, ByVal index As Integer) As Integer
        End Function
        <DllImport("pdfium")> Friend Shared Function FPDFPage_New(ByVal doc As IntPtr, ByVal index As Integer, ByVal width As Double, ByVal height As Double) As IntPtr
        End Function
        <DllImport("pdfium")> Friend Shared Sub FPDFPage_Delete(ByVal doc As IntPtr, ByVal index As Integer)
        End Sub
        <DllImport("pdfium")> Friend Shared Function FPDF_LoadPage(ByVal doc As IntPtr, ByVal index As Integer) As IntPtr
        End Function
        <DllImport("pdfium")> Friend Shared Sub FPDF_ClosePage(ByVal page As IntPtr)
        End Sub
        <DllImport("pdfium")> Friend Shared Function FPDF_GetPageWidthF(ByVal page As IntPtr) As Single
        End Function
        <DllImport("pdfium")> Friend Shared Function FPDF_GetPageHeightF(ByVal page As IntPtr) As Single
        End Function
        <DllImport("pdfium")> Friend Shared Sub FPDFPage_SetMediaBox(ByVal page As IntPtr, ByVal left As Single, ByVal bottom As Single, ByVal right As Single, ByVal top As Single)
        End Sub
        <DllImport("pdfium")> Friend Shared Sub FPDFPage_SetCropBox(ByVal page As IntPtr, ByVal left As Single, ByVal bottom As Single, ByVal right As Single, ByVal top As Single)
        End Sub
        <DllImport("pdfium")> Friend Shared Function FPDFPageObj_NewImageObj(ByVal doc As IntPtr) As IntPtr
        End Function
        <DllImport("pdfium")> Friend Shared Function FPDFImageObj_SetBitmap(ByVal pages As IntPtr, ByVal count As Integer, ByVal image As IntPtr, ByVal bitmap As IntPtr) As Integer
        End Function
        <DllImport("pdfium")> Friend Shared Function FPDFImageObj_SetMatrix(ByVal image As IntPtr, ByVal a As Double, ByVal b As Double, ByVal c As Double, ByVal d As Double, ByVal e As Double, ByVal f As Double) As Integer
        End Function
        <DllImport("pdfium")> Friend Shared Sub FPDFPage_InsertObject(ByVal page As IntPtr, ByVal obj As IntPtr)
        End Sub
        <DllImport("pdfium")> Friend Shared Function FPDFPage_GenerateContent(ByVal page As IntPtr) As Integer
        End Function
        <DllImport("pdfium")> Friend Shared Function FPDFBitmap_Create(ByVal width As Integer, ByVal height As Integer, ByVal alpha As Integer) As IntPtr
        End Function
        <DllImport("pdfium")> Friend Shared Function FPDFBitmap_CreateEx(ByVal width As Integer, ByVal height As Integer, ByVal format As Integer, ByVal scan0 As IntPtr, ByVal stride As Integer) As IntPtr
        End Function
        <DllImport("pdfium")> Friend Shared Function FPDFBitmap_FillRect(ByVal bitmap As IntPtr, ByVal left As Integer, ByVal top As Integer, ByVal width As Integer, ByVal height As Integer, ByVal color As UInteger) As Integer
        End Function
        <DllImport("pdfium")> Friend Shared Function FPDFBitmap_GetBuffer(ByVal bitmap As IntPtr) As IntPtr
        End Function
        <DllImport("pdfium")> Friend Shared Function FPDFBitmap_GetStride(ByVal bitmap As IntPtr) As Integer
        End Function
        <DllImport("pdfium")> Friend Shared Sub FPDFBitmap_Destroy(ByVal bitmap As IntPtr)
        End Sub
        <DllImport("pdfium")> Friend Shared Sub FPDF_RenderPageBitmap(ByVal bitmap As IntPtr, ByVal page As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, ByVal rotate As Integer, ByVal flags As Integer)
        End Sub
    End Class
End Namespace
