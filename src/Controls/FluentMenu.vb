Namespace Controls
    ''' <summary>
    ''' The icons of the document view's context menus.
    ''' </summary>
    Public Enum FluentMenuIcon
        ''' <summary>
        ''' Copy, Print and Properties have no case in Create, so Case Else passes their enum names
        ''' as the caption.
        ''' </summary>
        Copy
        Paste
        InsertPage
        Duplicate
        PageSize
        Print
        Crop
        Delete
        Extract
        Ocr
        Rotate
        RotateLeft
        RotateRight
        Redact
        RedactRange
        Thumbnails
        ZoomIn
        ZoomOut
        NextPage
        PreviousPage
        Note
        Bookmark
        Properties
    End Enum

    ''' <summary>
    ''' Draws a context-menu icon with the ribbon's glyphs (FrmMain.CreateRibbonMenuIcon), picked by
    ''' the ribbon caption whose glyph fits the command.
    ''' </summary>
    Public NotInheritable Class FluentMenuIconFactory
        ''' <summary>
        ''' One dark grey is used for every icon, so all context-menu glyphs share a tint whatever
        ''' command they stand for.
        ''' </summary>
        Private Shared ReadOnly IconColor As Color = Color.FromArgb(55, 64, 78)

        ''' <summary>
        ''' The private constructor blocks instances, so the class is reached only through its
        ''' shared Create.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Function Create(icon As FluentMenuIcon, size As Integer) As Image
            Dim caption As String
            ' Several icons map to the same caption and so get the same glyph. RotateLeft and
            ' RotateRight, for example, draw identical icons, and the menu text alone tells them
            ' apart.
            Select Case icon
                Case FluentMenuIcon.InsertPage : caption = "trang trắng"
                Case FluentMenuIcon.Duplicate : caption = "nhân đôi"
                Case FluentMenuIcon.PageSize, FluentMenuIcon.Thumbnails : caption = "vừa trang"
                Case FluentMenuIcon.Crop : caption = "crop"
                Case FluentMenuIcon.Delete, FluentMenuIcon.Redact, FluentMenuIcon.RedactRange : caption = "xóa"
                Case FluentMenuIcon.Extract : caption = "extract"
                Case FluentMenuIcon.Ocr, FluentMenuIcon.Note : caption = "văn bản"
                Case FluentMenuIcon.Rotate, FluentMenuIcon.RotateLeft, FluentMenuIcon.RotateRight : caption = "xoay"
                Case FluentMenuIcon.ZoomIn : caption = "phóng to"
                Case FluentMenuIcon.ZoomOut : caption = "thu nhỏ"
                Case FluentMenuIcon.NextPage : caption = "trang sau"
                Case FluentMenuIcon.PreviousPage : caption = "trang trước"
                Case FluentMenuIcon.Bookmark : caption = "bookmark"
                ' Paste borrows the caption "insert".
                Case FluentMenuIcon.Paste : caption = "insert"
                ' Case Else turns the enum value into its name, so Print becomes the caption
                ' "Print".
                Case Else : caption = icon.ToString()
            End Select
            ' The second argument is always empty, and the requested size goes straight through to
            ' the ribbon's icon builder.
            Return Forms.FrmMain.CreateRibbonMenuIcon(caption, String.Empty, IconColor, size)
        End Function
    End Class

    ''' <summary>
    ''' Flat white context menus with the window's light hover colours.
    ''' </summary>
    Public NotInheritable Class FluentContextMenuRenderer
        Inherits ToolStripProfessionalRenderer

        Public Sub New()
            ' The custom color table must be passed to the base constructor, because the
            ' professional renderer reads its colors from that table.
            MyBase.New(New FluentMenuColors())
            ' Square corners match the flat white look of the drop-down.
            RoundedEdges = False
        End Sub

        Private NotInheritable Class FluentMenuColors
            Inherits ProfessionalColorTable

            ''' <summary>
            ''' This light grey fills a menu item under the mouse.
            ''' </summary>
            Public Overrides ReadOnly Property MenuItemSelected As Color
                Get
                    Return Color.FromArgb(237, 239, 243)
                End Get
            End Property

            ''' <summary>
            ''' Item and menu borders share this grey, so a hovered item's outline matches the menu
            ''' edge.
            ''' </summary>
            Public Overrides ReadOnly Property MenuItemBorder As Color
                Get
                    Return Color.FromArgb(224, 227, 232)
                End Get
            End Property

            Public Overrides ReadOnly Property MenuBorder As Color
                Get
                    Return Color.FromArgb(224, 227, 232)
                End Get
            End Property

            Public Overrides ReadOnly Property ToolStripDropDownBackground As Color
                Get
                    Return Color.White
                End Get
            End Property

            ''' <summary>
            ''' All three image-margin stops are white, so the icon column shows no gradient strip
            ''' against the white drop-down background.
            ''' </summary>
            Public Overrides ReadOnly Property ImageMarginGradientBegin As Color
                Get
                    Return Color.White
                End Get
            End Property

            Public Overrides ReadOnly Property ImageMarginGradientMiddle As Color
                Get
                    Return Color.White
                End Get
            End Property

            Public Overrides ReadOnly Property ImageMarginGradientEnd As Color
                Get
                    Return Color.White
                End Get
            End Property
        End Class
    End Class
End Namespace
