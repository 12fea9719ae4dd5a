Imports System.IO

Namespace Models
    ''' <summary>
    ''' One open PDF. The view renders and rewrites a working copy in a folder of its own under
    ''' the temp folder; saving writes the original.
    ''' </summary>
    Public NotInheritable Class PdfDocumentSession
        Implements IDisposable

        ''' <summary>
        ''' Each session gets its own folder named by a new GUID in "N" form, so two open files with
        ''' the same name never share a working copy.
        ''' </summary>
        Public Sub New(path As String)
            OriginalPath = IO.Path.GetFullPath(path)
            WorkingDirectory = IO.Path.Combine(IO.Path.GetTempPath(), "DraviTec", Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(WorkingDirectory)
            WorkingPath = IO.Path.Combine(WorkingDirectory, IO.Path.GetFileName(OriginalPath))
            File.Copy(OriginalPath, WorkingPath, True)
        End Sub

        Public ReadOnly Property OriginalPath As String
        Public ReadOnly Property WorkingDirectory As String
        Public ReadOnly Property WorkingPath As String
        ''' <summary>
        ''' Set outside this class. While true, DisplayName adds " *" after the file name, so
        ''' "a.pdf" shows as "a.pdf *".
        ''' </summary>
        Public Property IsDirty As Boolean
        Public Property CurrentPageIndex As Integer

        Public ReadOnly Property DisplayName As String
            Get
                Return IO.Path.GetFileName(OriginalPath) & If(IsDirty, " *", String.Empty)
            End Get
        End Property

        Public Sub Save()
            ' If the copy throws, the next line is skipped and IsDirty stays true.
            File.Copy(WorkingPath, OriginalPath, True)
            IsDirty = False
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                ' Removes the whole working folder with everything in it; any failure is
                ' swallowed, so Dispose does not throw.
                If Directory.Exists(WorkingDirectory) Then Directory.Delete(WorkingDirectory, True)
            Catch
            End Try
        End Sub
    End Class
End Namespace
