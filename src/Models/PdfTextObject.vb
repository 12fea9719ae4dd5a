' Holds one editable text box tied to a PDF page: its text, font styling, colour, rotation, border
' look, and its placement and size as ratio values rather than absolute units. The Source* members
' keep a second set of bounds and a list of rectangles. HasSourceBounds and IsOriginalPdfText mark
' objects that came from text already in the PDF.
Namespace Models
    Public NotInheritable Class PdfTextObject
        Public Sub New()
            ' The "N" format gives 32 hex digits with no hyphens, so each new object gets its own
            ' Id unless a caller overwrites it.
            Id = Guid.NewGuid().ToString("N")
        End Sub

        Public Property Id As String
        Public Property PageIndex As Integer
        Public Property Text As String = String.Empty
        Public Property XRatio As Double
        Public Property YRatio As Double
        Public Property WidthRatio As Double
        Public Property HeightRatio As Double
        Public Property Alignment As String = "Left"
        Public Property FontName As String = "Arial"
        Public Property FontSize As Double = 12
        Public Property Bold As Boolean
        Public Property Italic As Boolean
        Public Property Underline As Boolean
        Public Property Strikeout As Boolean
        Public Property ForeColor As Color = Color.Black
        Public Property Role As String = String.Empty
        Public Property Rotation As Double = 0
        Public Property IsOriginalPdfText As Boolean = False
        ''' <summary>
        ''' A freshly built object counts as new and modified. Code that loads text already in the
        ''' PDF has to set IsOriginalPdfText and IsModified itself.
        ''' </summary>
        Public Property IsModified As Boolean = True
        ''' <summary>
        ''' When this flag is False, the four Source ratios below keep their default of zero.
        ''' </summary>
        Public Property HasSourceBounds As Boolean = False
        Public Property SourceXRatio As Double
        Public Property SourceYRatio As Double
        Public Property SourceWidthRatio As Double
        Public Property SourceHeightRatio As Double
        ''' <summary>
        ''' Each instance starts with its own empty list, so it is not Nothing and not shared
        ''' between objects.
        ''' </summary>
        Public Property SourceEraseRects As List(Of RectangleF) = New List(Of RectangleF)()
        Public Property BorderColor As Color = Color.FromArgb(220, 190, 25, 25)
        Public Property BorderWidth As Double = 1.5
        Public Property BorderStyle As String = "Solid"
        Public Property BorderRadius As Double = 12
    End Class
End Namespace
