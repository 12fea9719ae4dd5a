' Declares the viewer's delegate signatures for image, shape and text selection changes, each
' passing the sender and whether a selection exists, plus a private enum of page-fit modes.
Namespace Controls
    Partial Public NotInheritable Class PdfDocumentView
        Inherits UserControl

        Public Delegate Sub ImageSelectionChangedEventHandler(sender As Object, hasSelection As Boolean)

        Public Delegate Sub ShapeSelectionChangedEventHandler(sender As Object, hasSelection As Boolean)

        Public Delegate Sub TextSelectionChangedEventHandler(sender As Object, hasSelection As Boolean)

        ''' <summary>
        ''' Each fit mode is given an explicit integer value, from 0 to 2.
        ''' </summary>
        Private Enum ViewerFitMode
            FitPageMode = 0
            FitWidthMode = 1
            ManualMode = 2
        End Enum

    End Class

End Namespace
