' A stand-in for the PdfiumViewer library that does the work through native PDFium ("pdfium.dll", mapped to libpdfium.so on Mono).
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Text

Namespace PdfiumViewer
    ''' <summary>Values are PDFium's FPDF_RenderPageBitmap flags and are passed through unchanged.</summary>
    Public Enum PdfRenderFlags
        ''' <summary>
        ''' Only None and Annotations exist in this stub, while PdfiumViewer's PdfRenderFlags also
        ''' defines further flags such as Transparent and CorrectFromDpi.
        ''' </summary>
        None = 0
        ''' <summary>FPDF_ANNOT: draw annotations.</summary>
        Annotations = &H1
    End Enum

    ''' <summary>One text rectangle in page points, origin at the top-left of the page as displayed.</summary>
    Public Class PdfTextBounds
        Public Property Left As Double
        Public Property Top As Double
        Public Property Right As Double
        Public Property Bottom As Double
    End Class

    Public Class PdfDocument
        Implements IDisposable

        ''' <summary>
        ''' PDFium is not thread-safe, so every native call, including the one-time
        ''' FPDF_InitLibrary, runs under this lock.
        ''' </summary>
        Private Shared ReadOnly NativeLock As New Object()
        Private Shared _libraryInitialized As Boolean
        Private _document As IntPtr

        Private Sub New(document As IntPtr)
            _document = document
            PageCount = FPDF_GetPageCount(document)
            Dim sizes As New List(Of SizeF)()
            For i = 0 To PageCount - 1
                Dim w, h As Double
                FPDF_GetPageSizeByIndex(document, i, w, h)
                sizes.Add(New SizeF(CSng(w), CSng(h)))
            Next
            PageSizes = sizes.AsReadOnly()
        End Sub

        Public ReadOnly Property PageCount As Integer

        ''' <summary>Page sizes in points, as displayed (crop box, /Rotate applied).</summary>
        Public ReadOnly Property PageSizes As IList(Of SizeF)

        Public Shared Function Load(path As String) As PdfDocument
            If String.IsNullOrEmpty(path) Then Throw New ArgumentNullException(NameOf(path))
            Dim fullPath = IO.Path.GetFullPath(path)
            SyncLock NativeLock
                If Not _libraryInitialized Then
                    FPDF_InitLibrary()
                    _libraryInitialized = True
                End If
                Dim document = FPDF_LoadDocument(Encoding.UTF8.GetBytes(fullPath & ChrW(0)), IntPtr.Zero)
                If document = IntPtr.Zero Then
                    Select Case FPDF_GetLastError()
                        Case 2UI : Throw New IO.FileNotFoundException("PDF file not found or could not be opened: " & fullPath, fullPath)
                        ' A corrupt, password-protected or unsupported file raises IOException in
                        ' this stub, where PdfiumViewer throws its own PdfException.
                        Case 3UI : Throw New IO.IOException("File is not a PDF or is corrupted: " & fullPath)
                        Case 4UI : Throw New IO.IOException("PDF requires a password or the password is incorrect: " & fullPath)
                        Case 5UI : Throw New IO.IOException("PDF uses an unsupported security scheme: " & fullPath)
                        Case Else : Throw New IO.IOException("PDFium could not load the PDF: " & fullPath)
                    End Select
                End If
                Return New PdfDocument(document)
            End SyncLock
        End Function

        ''' <summary>
        ''' Renders the page to fill a width x height bitmap on white. Only the pixel size decides
        ''' the scale; dpiX/dpiY become the bitmap's resolution.
        ''' </summary>
        Public Function Render(page As Integer, width As Integer, height As Integer, dpiX As Single, dpiY As Single, flags As PdfRenderFlags) As Image
            If width <= 0 OrElse height <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(width), "Width and height must be positive.")
            Dim result As New Bitmap(width, height, PixelFormat.Format32bppArgb)
            Try
                WithPage(page, False,
                    Function(pageHandle, textPage)
                        Dim nativeBitmap = FPDFBitmap_Create(width, height, 1)
                        If nativeBitmap = IntPtr.Zero Then Throw New OutOfMemoryException("PDFium could not create a bitmap.")
                        Try
                            ' The page is always drawn on opaque white. PdfiumViewer skips this
                            ' fill when the Transparent flag is given, and this stub's flags
                            ' cannot express that.
                            FPDFBitmap_FillRect(nativeBitmap, 0, 0, width, height, &HFFFFFFFFUI)
                            FPDF_RenderPageBitmap(nativeBitmap, pageHandle, 0, 0, width, height, 0, CInt(flags))
                            Dim source = FPDFBitmap_GetBuffer(nativeBitmap)
                            Dim sourceStride = FPDFBitmap_GetStride(nativeBitmap)
                            Dim data = result.LockBits(New Rectangle(0, 0, width, height), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
                            Try
                                ' Both are BGRA in memory; rows are copied one by one since the strides may differ.
                                Dim row(width * 4 - 1) As Byte
                                For y = 0 To height - 1
                                    Marshal.Copy(IntPtr.Add(source, y * sourceStride), row, 0, row.Length)
                                    Marshal.Copy(row, 0, IntPtr.Add(data.Scan0, y * data.Stride), row.Length)
                                Next
                            Finally
                                result.UnlockBits(data)
                            End Try
                        Finally
                            FPDFBitmap_Destroy(nativeBitmap)
                        End Try
                        Return True
                    End Function)
            Catch
                result.Dispose()
                Throw
            End Try
            If dpiX > 0 AndAlso dpiY > 0 Then result.SetResolution(dpiX, dpiY)
            Return result
        End Function

        ''' <summary>
        ''' The page text exactly as PDFium gives it, generated CR/LF between lines included, so
        ''' indices in the string are PDFium's character indices.
        ''' </summary>
        Public Function GetPdfText(page As Integer) As String
            Return WithPage(page, True,
                Function(pageHandle, textPage)
                    Dim count = FPDFText_CountChars(textPage)
                    If count <= 0 Then Return String.Empty
                    Dim buffer((count + 1) * 2 - 1) As Byte
                    Dim written = FPDFText_GetText(textPage, 0, count, buffer)
                    ' written counts the terminating zero.
                    Return Encoding.Unicode.GetString(buffer, 0, Math.Max(0, Math.Min(count, written - 1)) * 2)
                End Function)
        End Function

        ''' <summary>
        ''' Rectangles covering PDFium characters startIndex .. startIndex + length - 1, in points
        ''' with a top-left origin on the page as displayed.
        ''' </summary>
        Public Function GetPdfTextBounds(page As Integer, startIndex As Integer, length As Integer) As IList(Of PdfTextBounds)
            Return WithPage(page, True,
                Function(pageHandle, textPage)
                    Dim result As New List(Of PdfTextBounds)()
                    If startIndex < 0 OrElse length <= 0 Then Return result
                    ' PDFium's rectangles are in PDF user space (origin bottom-left, before the
                    ' crop box and /Rotate). FPDF_PageToDevice maps them onto the displayed page;
                    ' the page is scaled up so its integer output keeps 1/Scale point precision.
                    Const Scale As Integer = 100
                    Dim size = PageSizes(page)
                    Dim sizeX = CInt(Math.Round(size.Width * Scale)), sizeY = CInt(Math.Round(size.Height * Scale))
                    Dim rectCount = FPDFText_CountRects(textPage, startIndex, length)
                    For i = 0 To rectCount - 1
                        Dim l, t, r, b As Double
                        If FPDFText_GetRect(textPage, i, l, t, r, b) = 0 Then Continue For
                        Dim x1, y1, x2, y2 As Integer
                        FPDF_PageToDevice(pageHandle, 0, 0, sizeX, sizeY, 0, l, t, x1, y1)
                        FPDF_PageToDevice(pageHandle, 0, 0, sizeX, sizeY, 0, r, b, x2, y2)
                        result.Add(New PdfTextBounds With {
                            .Left = Math.Min(x1, x2) / Scale, .Right = Math.Max(x1, x2) / Scale,
                            .Top = Math.Min(y1, y2) / Scale, .Bottom = Math.Max(y1, y2) / Scale})
                    Next
                    Return result
                End Function)
        End Function

        ''' <summary>Closes the document, which releases the file. Safe to call more than once.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock NativeLock
                If _document <> IntPtr.Zero Then
                    FPDF_CloseDocument(_document)
                    _document = IntPtr.Zero
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Runs work under the lock with the page (and its text page when asked) open, closing
        ''' both afterwards whatever happens.
        ''' </summary>
        Private Function WithPage(Of T)(page As Integer, withText As Boolean, work As Func(Of IntPtr, IntPtr, T)) As T
            SyncLock NativeLock
                If _document = IntPtr.Zero Then Throw New ObjectDisposedException(NameOf(PdfDocument))
                If page < 0 OrElse page >= PageCount Then Throw New ArgumentOutOfRangeException(NameOf(page))
                Dim pageHandle = FPDF_LoadPage(_document, page)
                If pageHandle = IntPtr.Zero Then Throw New IO.IOException("PDFium could not load page " & page & ".")
                Dim textPage = IntPtr.Zero
                Try
                    If withText Then
                        textPage = FPDFText_LoadPage(pageHandle)
                        If textPage = IntPtr.Zero Then Throw New IO.IOException("PDFium could not read the text of page " & page & ".")
                    End If
                    Return work(pageHandle, textPage)
                Finally
                    If textPage <> IntPtr.Zero Then FPDFText_ClosePage(textPage)
                    FPDF_ClosePage(pageHandle)
                End Try
            End SyncLock
        End Function

        <DllImport("pdfium.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Sub FPDF_InitLibrary()
        End Sub

        <DllImport("pdfium.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function FPDF_LoadDocument(utf8Path As Byte(), password As IntPtr) As IntPtr
        End Function

        ''' <summary>Returns C unsigned long; only the low 32 bits are read, which holds on every ABI.</summary>
        <DllImport("pdfium.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function FPDF_GetLastError() As UInteger
        End Function

        <DllImport("pdfium.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Sub FPDF_CloseDocument(document As IntPtr)
        End Sub

        <DllImport("pdfium.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function FPDF_GetPageCount(document As IntPtr) As Integer
        End Function

        <DllImport("pdfium.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function FPDF_GetPageSizeByIndex(document As IntPtr, pageIndex As Integer, ByRef width As Double, ByRef height As Double) As Integer
        End Function

        <DllImport("pdfium.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function FPDF_LoadPage(document As IntPtr, pageIndex As Integer) As IntPtr
        End Function

        <DllImport("pdfium.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Sub FPDF_ClosePage(page As IntPtr)
        End Sub

        <DllImport("pdfium.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function FPDF_PageToDevice(page As IntPtr, startX As Integer, startY As Integer, sizeX As Integer, sizeY As Integer, rotate As Integer,
                                                  pageX As Double, pageY As Double, ByRef deviceX As Integer, ByRef deviceY As Integer) As Integer
        End Function

        <DllImport("pdfium.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function FPDFBitmap_Create(width As Integer, height As Integer, alpha As Integer) As IntPtr
        End Function

        <DllImport("pdfium.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function FPDFBitmap_FillRect(bitmap As IntPtr, left As Integer, top As Integer, width As Integer, height As Integer, color As UInteger) As Integer
        End Function

        <DllImport("pdfium.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Sub FPDF_RenderPageBitmap(bitmap As IntPtr, page As IntPtr, startX As Integer, startY As Integer, sizeX As Integer, sizeY As Integer, rotate As Integer, flags As Integer)
        End Sub

        <DllImport("pdfium.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function FPDFBitmap_GetBuffer(bitmap As IntPtr) As IntPtr
        End Function

        <DllImport("pdfium.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function FPDFBitmap_GetStride(bitmap As IntPtr) As Integer
        End Function

        <DllImport("pdfium.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Sub FPDFBitmap_Destroy(bitmap As IntPtr)
        End Sub

        <DllImport("pdfium.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function FPDFText_LoadPage(page As IntPtr) As IntPtr
        End Function

        <DllImport("pdfium.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Sub FPDFText_ClosePage(textPage As IntPtr)
        End Sub

        <DllImport("pdfium.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function FPDFText_CountChars(textPage As IntPtr) As Integer
        End Function

        <DllImport("pdfium.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function FPDFText_GetText(textPage As IntPtr, startIndex As Integer, count As Integer, <Out> result As Byte()) As Integer
        End Function

        <DllImport("pdfium.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function FPDFText_CountRects(textPage As IntPtr, startIndex As Integer, count As Integer) As Integer
        End Function

        <DllImport("pdfium.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function FPDFText_GetRect(textPage As IntPtr, rectIndex As Integer, ByRef left As Double, ByRef top As Double, ByRef right As Double, ByRef bottom As Double) As Integer
        End Function
    End Class
End Namespace
