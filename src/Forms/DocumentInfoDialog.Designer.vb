Imports System.Windows.Forms

Namespace Forms
    Partial Public NotInheritable Class DocumentInfoDialog
        Inherits Form

        Private ReadOnly _txtTitle As New TextBox()
        Private ReadOnly _txtAuthor As New TextBox()
        Private ReadOnly _txtSubject As New TextBox()
        Private ReadOnly _txtKeywords As New TextBox()
        Private ReadOnly _txtCreator As New TextBox()
        Private ReadOnly _txtProducer As New TextBox()
    End Class
End Namespace
