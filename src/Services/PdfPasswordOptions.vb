Namespace Services
    ''' <summary>
    ''' Cấu hình mật khẩu và quyền truy cập cần thiết để khóa hoặc gỡ khóa tài liệu PDF.
    ''' </summary>
    Public NotInheritable Class PdfPasswordOptions
        Public Property UserPassword As String = String.Empty
        Public Property OwnerPassword As String = String.Empty
        ''' <summary>
        ''' Every permission defaults to allowed and AES-256 defaults to off, so a caller must
        ''' switch off each right it means to withhold.
        ''' </summary>
        Public Property PermitPrint As Boolean = True
        Public Property PermitModify As Boolean = True
        Public Property PermitCopy As Boolean = True
        Public Property PermitAnnotations As Boolean = True
        Public Property PermitForms As Boolean = True
        Public Property PermitAssemble As Boolean = True
        Public Property PermitFullQualityPrint As Boolean = True
        Public Property UseAes256 As Boolean = False
    End Class
End Namespace
