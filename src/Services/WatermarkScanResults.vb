Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.Advanced
Imports PdfSharp.Pdf.IO

Namespace Services
    ''' <summary>
    ''' Một tài nguyên xuất hiện trên nhiều trang, có khả năng là watermark.
    ''' </summary>
    Public NotInheritable Class WatermarkCandidate
        Public Property ResourceName As String = String.Empty
        Public Property PageCount As Integer
        Public Property UsageCount As Integer
        Public Property TotalPages As Integer
        Public ReadOnly Property Percentage As Integer
            Get
                ' This is the rounded share of pages, and 0 when TotalPages is not positive. For
                ' example, 3 of 7 pages gives 43.
                Return If(TotalPages <= 0, 0, CInt(PageCount * 100.0 / TotalPages))
            End Get
        End Property

        Public ReadOnly Property DisplayText As String
            Get
                Return String.Format("{0}    - xuất hiện {1}/{2} trang ({3}%) - {4} lần", ResourceName, PageCount, TotalPages, Percentage, UsageCount)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Kết quả quét: các thành phần có khả năng là watermark,
    ''' để người dùng duyệt, chọn và đồng ý xóa.
    ''' </summary>
    Public NotInheritable Class WatermarkScanResult
        Public Property StandardWatermarkAnnotations As Integer
        ''' <summary>
        ''' The list is read-only as a property, so callers fill it rather than replace it.
        ''' </summary>
        Public ReadOnly Property Candidates As New List(Of WatermarkCandidate)
    End Class

    ''' <summary>
    ''' Kết quả xóa: số chú thích và số thao tác vẽ đã bị xóa,
    ''' cùng số trang đã bị thay đổi.
    ''' </summary>
    Public NotInheritable Class WatermarkRemovalResult
        Public Property RemovedAnnotations As Integer
        Public Property RemovedDrawOperations As Integer
        Public Property ChangedPages As Integer
    End Class

End Namespace
