' Tracks the open document sessions, returning the existing session when the same file is opened
' again. The workspace owns its sessions: it disposes them when they are closed through it or when
' it is disposed itself.
Imports System.IO
Imports DraviTec.Models

Namespace Core
    Public NotInheritable Class PdfWorkspace
        Implements IDisposable

        Private ReadOnly _documents As New List(Of PdfDocumentSession)()

        Public ReadOnly Property Documents As IReadOnlyList(Of PdfDocumentSession)
            Get
                Return _documents.AsReadOnly()
            End Get
        End Property

        Public Function OpenDocument(path As String) As PdfDocumentSession
            ' The requested path is made absolute and compared, ignoring case, with each session's
            ' OriginalPath.
            Dim existing = _documents.FirstOrDefault(Function(item) String.Equals(item.OriginalPath, IO.Path.GetFullPath(path), StringComparison.OrdinalIgnoreCase))
            If existing IsNot Nothing Then
                Return existing
            End If

            Dim session = New PdfDocumentSession(path)
            _documents.Add(session)
            Return session
        End Function

        Public Sub CloseDocument(session As PdfDocumentSession)
            If session Is Nothing Then Return
            ' Remove returns False for a session not in this list, so such a session is left
            ' undisposed.
            If _documents.Remove(session) Then
                session.Dispose()
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Disposal runs over a copy of the list, so the loop is unaffected if the list changes
            ' meanwhile.
            For Each session In _documents.ToArray()
                session.Dispose()
            Next

            _documents.Clear()
        End Sub
    End Class
End Namespace
