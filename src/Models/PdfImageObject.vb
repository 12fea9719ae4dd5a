Namespace Models
    ''' <summary>
    ''' An image placed on a page. Position and size are ratios of the page size.
    ''' </summary>
    Public NotInheritable Class PdfImageObject
        Public Sub New()
            Id = Guid.NewGuid().ToString("N")
        End Sub

        Public Property Id As String
        Public Property PageIndex As Integer
        Public Property ImagePath As String = String.Empty
        Public Property XRatio As Double
        Public Property YRatio As Double
        Public Property WidthRatio As Double
        Public Property HeightRatio As Double
        Public Property Rotation As Integer
        Public Property Opacity As Double = 1
        ''' <summary>
        ''' "AboveText" or "BelowText".
        ''' </summary>
        Public Property Layer As String = "AboveText"
        Public Property IsLocked As Boolean
    End Class
End Namespace
