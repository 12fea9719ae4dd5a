' Opens PDF documents through PdfiumViewer and makes sure the CJK font hook is attempted before
' the first document reaches a caller.
Imports PdfiumViewer

Namespace Services
Public NotInheritable Class PdfiumDocumentLoader
    Private Shared ReadOnly SyncRoot As New Object()
    Private Shared _bootstrapCompleted As Boolean

    Private Sub New()
    End Sub

    Public Shared Function Load(path As String) As PdfDocument
        If String.IsNullOrWhiteSpace(path) Then
            Throw New ArgumentException("Đường dẫn PDF không hợp lệ.", NameOf(path))
        End If

        If _bootstrapCompleted Then
            Return PdfDocument.Load(path)
        End If

        SyncLock SyncRoot
            If _bootstrapCompleted Then
                Return PdfDocument.Load(path)
            End If

            ' If this load throws, the flag stays false and the next call repeats the bootstrap.
            ' On success, the first file is opened twice.
            Using bootstrapDoc = PdfDocument.Load(path)
                'Intentionally released. Initializes PDFium once before loading CJK fallback fonts.
            End Using

            PdfiumCjkFontMapper.EnsureInstalled()
            ' The flag is set even when EnsureInstalled returns False, because the mapper itself
            ' never retries.
            _bootstrapCompleted = True
            Return PdfDocument.Load(path)
        End SyncLock
    End Function
End Class
End Namespace
