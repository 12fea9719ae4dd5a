Imports System.IO
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO

Namespace Services
    ''' <summary>
    ''' Reads and writes a PDF's document information (title, author, ...) with PDFsharp.
    ''' </summary>
    Public NotInheritable Class PdfDocumentInfoService
        ''' <summary>
        ''' Shared members only; the private constructor keeps the class from being instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Opens the PDF in Import mode, which only reads it, and fills the result before Using
        ''' closes the document. The name, path, size and fallback dates come from the file system,
        ''' and the rest comes from the Info dictionary.
        ''' </summary>
        Public Shared Function ReadInfo(path As String) As PdfDocumentInfoData
            Dim file As New FileInfo(path)
            Using document As PdfDocument = PdfReader.Open(path, PdfDocumentOpenMode.Import)
                Dim info = document.Info
                ' PDFsharp keeps the version as one integer, so 17 becomes 17 \ 10 = 1 and 17 Mod
                ' 10 = 7, giving "PDF 1.7". A date left at DateTime.MinValue is replaced by the
                ' file's own creation or last-write time.
                Return New PdfDocumentInfoData With {
                    .FileName = file.Name,
                    .FullPath = file.FullName,
                    .FileSizeText = FormatFileSize(file.Length),
                    .PageCount = document.PageCount,
                    .PdfVersion = "PDF " & (document.Version \ 10).ToString() & "." & (document.Version Mod 10).ToString(),
                    .CreatedText = FormatDate(info.CreationDate, file.CreationTime),
                    .ModifiedText = FormatDate(info.ModificationDate, file.LastWriteTime),
                    .Title = info.Title,
                    .Author = info.Author,
                    .Subject = info.Subject,
                    .Keywords = info.Keywords,
                    .Creator = info.Creator,
                    .Producer = info.Producer
                }
            End Using
        End Function

        ''' <summary>
        ''' Writes the editable fields; the file is replaced only after a full save succeeded.
        ''' </summary>
        Public Shared Sub UpdateInfo(path As String, info As PdfDocumentInfoData)
            ' The document is saved to this sibling file first, for example
            ' report.pdf.rewrite.tmp. The original is overwritten only after Using has closed the
            ' document, and if Save throws, the copy never happens and the original stays as it
            ' was.
            Dim temp As String = path & ".rewrite.tmp"
            Using document As PdfDocument = PdfReader.Open(path, PdfDocumentOpenMode.Modify)
                ' A field that is Nothing is stored as an empty string instead of being passed on
                ' as Nothing.
                document.Info.Title = If(info.Title, String.Empty)
                document.Info.Author = If(info.Author, String.Empty)
                document.Info.Subject = If(info.Subject, String.Empty)
                document.Info.Keywords = If(info.Keywords, String.Empty)
                document.Info.Creator = If(info.Creator, String.Empty)
                ' Info.Producer has no setter; the entry is written directly.
                document.Info.Elements.SetString("/Producer", If(info.Producer, String.Empty))
                ' Stamped with local time on every update, so a later ReadInfo shows this save as
                ' the modification time.
                document.Info.ModificationDate = DateTime.Now
                document.Save(temp)
            End Using
            ' Runs after the document is disposed. The copy overwrites the original in place, and
            ' then the temporary file is removed.
            File.Copy(temp, path, True)
            File.Delete(temp)
        End Sub

        ''' <summary>
        ''' A DateTime.MinValue value picks the fallback. The result is day-first, and the culture's
        ''' date separator takes the place of the slash.
        ''' </summary>
        Private Shared Function FormatDate(value As DateTime, fallback As DateTime) As String
            Return If(value = DateTime.MinValue, fallback, value).ToString("dd/MM/yyyy HH:mm")
        End Function

        ''' <summary>
        ''' Uses binary units with at most two decimals: 1023 gives "1023 bytes", 1536 gives 1536 /
        ''' 1024 = 1.5 and so "1.5 KB", and 1048576 gives "1 MB".
        ''' </summary>
        Private Shared Function FormatFileSize(length As Long) As String
            If length >= 1024L * 1024L Then Return (length / 1024.0 / 1024.0).ToString("0.##") & " MB"
            If length >= 1024L Then Return (length / 1024.0).ToString("0.##") & " KB"
            Return length.ToString() & " bytes"
        End Function
    End Class
End Namespace
