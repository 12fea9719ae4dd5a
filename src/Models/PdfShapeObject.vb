Namespace Models
    ''' <summary>
    ''' A shape drawn on a page: "Rectangle", "Ellipse", "Line", "Arrow" or "Drawing" (free-hand
    ''' points). Coordinates are ratios of the page size.
    ''' </summary>
    Public NotInheritable Class PdfShapeObject
        Public Sub New()
            Id = Guid.NewGuid().ToString("N")
        End Sub

        Public Property Id As String
        Public Property PageIndex As Integer
        Public Property ShapeType As String = "Rectangle"
        Public Property X1Ratio As Double
        Public Property Y1Ratio As Double
        Public Property X2Ratio As Double
        Public Property Y2Ratio As Double
        Public Property StrokeColor As Color = Color.Red
        Public Property StrokeWidth As Double = 2
        ''' <summary>
        ''' "Solid", "Dash", "Dot" or "DashDot".
        ''' </summary>
        Public Property StrokeStyle As String = "Solid"
        Public Property FillColor As Color = Color.Transparent
        Public Property CornerRadius As Double
        Public Property Rotation As Double
        Public Property Points As List(Of PointF) = New List(Of PointF)()
    End Class
End Namespace
