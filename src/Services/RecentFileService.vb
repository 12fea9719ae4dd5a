' Keeps a list of up to ten file paths, most recent first, in a text file under the user's
' application data folder, one path per line. AddFile and RemoveFile each reload the list through
' LoadRecentFiles, edit it and write it back through Save, so the file is the only shared state.
' Persistence errors are swallowed.
Imports System.IO

Namespace Services
    Public NotInheritable Class RecentFileService
        Private Const MaxRecentFiles As Integer = 10

        Private Sub New()
        End Sub

        Private Shared ReadOnly Property StoragePath As String
            Get
                Dim root As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
                Dim appDir As String = Path.Combine(root, "DraviTec")
                Return Path.Combine(appDir, "recent_files.txt")
            End Get
        End Property

        Public Shared Function LoadRecentFiles() As List(Of String)
            Dim items As New List(Of String)()
            Try
                If Not File.Exists(StoragePath) Then
                    Return items
                End If

                ' Entries are compared ignoring case, and only the first occurrence of a path is
                ' kept.
                Dim unique As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each line As String In File.ReadAllLines(StoragePath)
                    Dim trimmed As String = If(line, String.Empty).Trim()
                    If trimmed.Length = 0 Then
                        Continue For
                    End If
                    If unique.Add(trimmed) Then
                        items.Add(trimmed)
                        ' Reading stops at the cap, so an oversized file never yields more than
                        ' ten entries.
                        If items.Count >= MaxRecentFiles Then
                            Exit For
                        End If
                    End If
                Next
            Catch
                ' Keep app stable even if persisted list is corrupted.
            End Try
            Return items
        End Function

        Public Shared Sub AddFile(filePath As String)
            If String.IsNullOrWhiteSpace(filePath) Then
                Return
            End If

            Try
                ' The path is made absolute so the same file added by a relative path still
                ' matches its stored entry.
                Dim normalized As String = Path.GetFullPath(filePath)
                Dim items = LoadRecentFiles()
                items.RemoveAll(Function(item) String.Equals(item, normalized, StringComparison.OrdinalIgnoreCase))
                items.Insert(0, normalized)
                ' The loaded list holds at most ten entries, so inserting one makes at most
                ' eleven, and the last is dropped.
                If items.Count > MaxRecentFiles Then
                    items.RemoveRange(MaxRecentFiles, items.Count - MaxRecentFiles)
                End If
                Save(items)
            Catch
                ' Ignore persistence errors.
            End Try
        End Sub

        Public Shared Sub RemoveFile(filePath As String)
            If String.IsNullOrWhiteSpace(filePath) Then
                Return
            End If

            Try
                Dim items = LoadRecentFiles()
                ' The given path is compared as is, without GetFullPath, so it must match a stored
                ' absolute path apart from case.
                items.RemoveAll(Function(item) String.Equals(item, filePath, StringComparison.OrdinalIgnoreCase))
                Save(items)
            Catch
                ' Ignore persistence errors.
            End Try
        End Sub

        Public Shared Sub Clear()
            Try
                If File.Exists(StoragePath) Then
                    File.Delete(StoragePath)
                End If
            Catch
                ' Ignore persistence errors.
            End Try
        End Sub

        Private Shared Sub Save(items As IEnumerable(Of String))
            Dim dir As String = Path.GetDirectoryName(StoragePath)
            If Not String.IsNullOrWhiteSpace(dir) Then
                Directory.CreateDirectory(dir)
            End If
            ' Save rewrites the whole file each time.
            File.WriteAllLines(StoragePath, items)
        End Sub
    End Class
End Namespace
