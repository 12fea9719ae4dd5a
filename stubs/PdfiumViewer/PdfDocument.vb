Namespace PdfiumViewer
    Public Enum PdfRenderFlags
        None = 0
        Annotations = 1
    End Enum

    Public Class PdfDocument
        Implements IDisposable
        Public ReadOnly Property PageCount As Integer
        Public ReadOnly Property PageSizes As IList(Of SizeF)
        Public Shared Function Load(path As String) As PdfDocument
            Throw New NotImplementedException()
        End Function
        Public Function Render(page As Integer, width As Integer, height As Integer, dpiX As Single, dpiY As Single, flags As PdfRenderFlags) As Image
            Throw New NotImplementedException()
        End Function
        Public Function GetPdfText(page As Integer) As String
            Return ""
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
