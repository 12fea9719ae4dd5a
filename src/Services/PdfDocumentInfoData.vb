Namespace Services
    ''' <summary>
    ''' File facts and the editable Info fields of one PDF, as the document information dialog
    ''' shows them.
    ''' </summary>
    Public NotInheritable Class PdfDocumentInfoData
        Public Property FileName As String = String.Empty
        Public Property FullPath As String = String.Empty
        Public Property FileSizeText As String = String.Empty
        Public Property PageCount As Integer
        Public Property PdfVersion As String = String.Empty
        Public Property CreatedText As String = String.Empty
        Public Property ModifiedText As String = String.Empty
        Public Property Title As String = String.Empty
        Public Property Author As String = String.Empty
        Public Property Subject As String = String.Empty
        Public Property Keywords As String = String.Empty
        Public Property Creator As String = String.Empty
        Public Property Producer As String = String.Empty
    End Class
End Namespace
