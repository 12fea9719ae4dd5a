' Finds and strips overlays that are drawn on many pages of a PDF, in two passes over the same
' file. Scan reads each page's content stream and /Annots array and reports candidates without
' saving anything. Remove takes names picked from those candidates and rewrites the file. Both
' passes identify an overlay by the key that GetDoResourceName builds for each Do operator, so a
' candidate's ResourceName is exactly the string Remove expects in resourceNames. Annotations
' whose /Subtype is /Watermark are counted by Scan and, when asked, deleted by Remove.
Imports System.IO
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.Advanced
Imports PdfSharp.Pdf.Content
Imports PdfSharp.Pdf.Content.Objects
Imports PdfSharp.Pdf.IO

Namespace Services
    Public NotInheritable Class PdfWatermarkRemovalService
        ''' <summary>
        ''' The class has only shared members, and this private constructor keeps it from being
        ''' created.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The document is opened in Modify mode but is never saved here, so the file on disk stays
        ''' as it was.
        ''' </summary>
        Public Shared Function Scan(path As String) As WatermarkScanResult
            If String.IsNullOrWhiteSpace(path) OrElse Not File.Exists(path) Then
                Throw New FileNotFoundException("Không tìm thấy tệp PDF.", path)
            End If

            Dim result As New WatermarkScanResult()
            ' Keys are the names used by Do operators together with the object they stand for, so
            ' the same name on different pages is one candidate only when it draws the same object.
            Dim resourcePages As New Dictionary(Of String, HashSet(Of Integer))(StringComparer.Ordinal)
            ' Counts every Do for a key, so two draws of one XObject on the same page add 2 here
            ' but only one page to resourcePages.
            Dim drawCounts As New Dictionary(Of String, Integer)(StringComparer.Ordinal)

            Using document = PdfReader.Open(path, PdfDocumentOpenMode.Modify)
                For pageIndex As Integer = 0 To document.PageCount - 1
                    Dim page = document.Pages(pageIndex)
                    ' Annotations are counted on every page, including pages whose content is
                    ' skipped below because it cannot be parsed.
                    result.StandardWatermarkAnnotations += CountStandardWatermarkAnnotations(page)

                    Dim sequence As CSequence = Nothing
                    ' A content stream that fails to parse skips that page instead of ending the
                    ' scan.
                    Try
                        sequence = ContentReader.ReadContent(page)
                    Catch
                        sequence = Nothing
                    End Try
                    If sequence Is Nothing Then
                        Continue For
                    End If

                    For Each item As CObject In sequence
                        Dim op = TryCast(item, COperator)
                        If op Is Nothing OrElse Not String.Equals(op.Name, "Do", StringComparison.Ordinal) Then
                            Continue For
                        End If
                        If op.Operands Is Nothing OrElse op.Operands.Count < 1 Then
                            Continue For
                        End If

                        ' Returns, for example, "/X0 #12" when the page's /XObject entry /X0
                        ' refers to object 12. An empty result means the operand was not a name.
                        Dim resourceName As String = GetDoResourceName(page, op)
                        If String.IsNullOrWhiteSpace(resourceName) Then
                            Continue For
                        End If
                        If Not resourcePages.ContainsKey(resourceName) Then
                            resourcePages(resourceName) = New HashSet(Of Integer)()
                            drawCounts(resourceName) = 0
                        End If
                        ' The HashSet keeps repeated draws on one page from counting as extra
                        ' pages.
                        resourcePages(resourceName).Add(pageIndex)
                        drawCounts(resourceName) += 1
                    Next
                Next

                ' The threshold is at least half the pages, rounded up, and never below 2. For 7
                ' pages it is Ceiling(3.5) = 4. For 3 pages it is 2. A one-page document can never
                ' reach 2, so it gets no candidates.
                Dim threshold As Integer = Math.Max(2, CInt(Math.Ceiling(document.PageCount * 0.5R)))
                For Each pair In resourcePages
                    If pair.Value.Count >= threshold Then
                        result.Candidates.Add(New WatermarkCandidate() With {
                            .ResourceName = pair.Key,
                            .PageCount = pair.Value.Count,
                            .UsageCount = drawCounts(pair.Key),
                            .TotalPages = document.PageCount
                        })
                    End If
                Next
            End Using

            ' Candidates are sorted by the most pages first. Ties are broken by key, ignoring
            ' case, so the order is stable from one run to the next.
            result.Candidates.Sort(Function(a As WatermarkCandidate, b As WatermarkCandidate)
                                       Dim pageCompare As Integer = b.PageCount.CompareTo(a.PageCount)
                                       If pageCompare <> 0 Then
                                           Return pageCompare
                                       End If
                                       Return String.Compare(a.ResourceName, b.ResourceName, StringComparison.OrdinalIgnoreCase)
                                   End Function)
            Return result
        End Function

        Public Shared Function Remove(path As String,
                                      resourceNames As IEnumerable(Of String),
                                      removeWatermarkAnnotations As Boolean) As WatermarkRemovalResult
            If String.IsNullOrWhiteSpace(path) OrElse Not File.Exists(path) Then
                Throw New FileNotFoundException("Không tìm thấy tệp PDF.", path)
            End If

            ' Matching is ordinal on trimmed entries. Callers must pass keys exactly as Scan built
            ' them, including the " #n" suffix when there is one.
            Dim removalSet As New HashSet(Of String)(StringComparer.Ordinal)
            If resourceNames IsNot Nothing Then
                For Each item In resourceNames
                    If Not String.IsNullOrWhiteSpace(item) Then
                        removalSet.Add(item.Trim())
                    End If
                Next
            End If

            Dim result As New WatermarkRemovalResult()
            Dim directory As String = System.IO.Path.GetDirectoryName(path)
            If String.IsNullOrWhiteSpace(directory) Then
                directory = Environment.CurrentDirectory
            End If
            ' The temporary file sits beside the source, so "report.pdf" gets
            ' "report.watermark.tmp.pdf". Any leftover file from an earlier run is deleted first.
            Dim tempPath As String = System.IO.Path.Combine(directory, System.IO.Path.GetFileNameWithoutExtension(path) & ".watermark.tmp.pdf")
            If File.Exists(tempPath) Then
                File.Delete(tempPath)
            End If

            Try
                Using document = PdfReader.Open(path, PdfDocumentOpenMode.Modify)
                    For pageIndex As Integer = 0 To document.PageCount - 1
                        Dim page = document.Pages(pageIndex)
                        Dim pageChanged As Boolean = False

                        ' Annotation removal is independent of the content filter and runs even
                        ' when removalSet is empty.
                        If removeWatermarkAnnotations Then
                            Dim removedAnnotations As Integer = RemoveStandardWatermarkAnnotations(page)
                            If removedAnnotations > 0 Then
                                result.RemovedAnnotations += removedAnnotations
                                pageChanged = True
                            End If
                        End If

                        ' With an empty set no content is parsed. The document is still saved and
                        ' copied back below.
                        If removalSet.Count > 0 Then
                            Dim sequence As CSequence = Nothing
                            Try
                                sequence = ContentReader.ReadContent(page)
                            Catch
                                sequence = Nothing
                            End Try

                            If sequence IsNot Nothing Then
                                Dim filtered As New CSequence()
                                Dim removedDraws As Integer = 0

                                ' Dropping a Do COperator also drops its name operand, because the
                                ' operands belong to the operator object. Surrounding operators
                                ' such as q, cm and Q are kept.
                                For Each item As CObject In sequence
                                    Dim skipItem As Boolean = False
                                    Dim op = TryCast(item, COperator)
                                    If op IsNot Nothing AndAlso
                                       String.Equals(op.Name, "Do", StringComparison.Ordinal) Then
                                        Dim resourceName As String = GetDoResourceName(page, op)
                                        If Not String.IsNullOrWhiteSpace(resourceName) AndAlso
                                           removalSet.Contains(resourceName) Then
                                            skipItem = True
                                            removedDraws += 1
                                        End If
                                    End If

                                    If Not skipItem Then
                                        filtered.Add(item)
                                    End If
                                Next

                                ' The content is replaced only when a draw was dropped, so the
                                ' other pages keep their streams as they were.
                                If removedDraws > 0 Then
                                    page.Contents.ReplaceContent(filtered)
                                    result.RemovedDrawOperations += removedDraws
                                    pageChanged = True
                                End If
                            End If
                        End If

                        ' A page counts once even if it lost both annotations and draws.
                        If pageChanged Then
                            result.ChangedPages += 1
                        End If
                    Next

                    ' Saving to the temporary file first means a failure during processing or
                    ' saving never reaches the original.
                    document.Save(tempPath)
                End Using

                ' The original is overwritten only after the document has been saved and disposed.
                File.Copy(tempPath, path, True)
            Finally
                ' Runs after both success and failure. Errors while deleting are swallowed so they
                ' cannot replace the result or the original exception.
                If File.Exists(tempPath) Then
                    Try
                        File.Delete(tempPath)
                    Catch
                    End Try
                End If
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Returns the last operand when it is a name, followed by the object number of the
        ''' XObject that the page's resources give it, otherwise an empty string, which callers
        ''' treat as no match.
        ''' </summary>
        Private Shared Function GetDoResourceName(page As PdfPage, op As COperator) As String
            If op Is Nothing Then
                Return String.Empty
            End If
            If op.Operands Is Nothing OrElse op.Operands.Count < 1 Then
                Return String.Empty
            End If

            ' For Do, the XObject name is the last operand.
            Dim lastIndex As Integer = op.Operands.Count - 1
            Dim nameOperand = TryCast(op.Operands(lastIndex), CName)
            If nameOperand Is Nothing Then
                Return String.Empty
            End If
            ' The name is looked up only in this page's /Resources /XObject dictionary. When there
            ' is no indirect reference there, the bare name such as "/Im1" is returned, and every
            ' page shares that key.
            Dim resources = page.Elements.GetDictionary("/Resources")
            Dim xObjects = If(resources Is Nothing, Nothing, resources.Elements.GetDictionary("/XObject"))
            Dim reference = If(xObjects Is Nothing, Nothing, TryCast(xObjects.Elements(nameOperand.Name), PdfReference))
            Return If(reference Is Nothing, nameOperand.Name, nameOperand.Name & " #" & reference.ObjectNumber.ToString())
        End Function

        ''' <summary>
        ''' A failure reading /Annots, or a missing /Annots array, counts as zero.
        ''' </summary>
        Private Shared Function CountStandardWatermarkAnnotations(page As PdfPage) As Integer
            If page Is Nothing Then
                Return 0
            End If

            Dim annots As PdfArray = Nothing
            Try
                annots = page.Elements.GetArray("/Annots")
            Catch
                Return 0
            End Try
            If annots Is Nothing Then
                Return 0
            End If

            Dim count As Integer = 0
            ' ResolveDictionary accepts both indirect and direct entries. Anything that is not a
            ' dictionary is skipped.
            For Each item As PdfItem In annots.Elements
                Dim dict = ResolveDictionary(item)
                If dict Is Nothing Then
                    Continue For
                End If

                Dim subtype As String = String.Empty
                Try
                    subtype = dict.Elements.GetName("/Subtype")
                Catch
                    subtype = String.Empty
                End Try

                ' The subtype is compared ignoring case. Entries without a readable /Subtype are
                ' left alone.
                If String.Equals(subtype, "/Watermark", StringComparison.OrdinalIgnoreCase) Then
                    count += 1
                End If
            Next

            Return count
        End Function

        Private Shared Function RemoveStandardWatermarkAnnotations(page As PdfPage) As Integer
            If page Is Nothing Then
                Return 0
            End If

            Dim annots As PdfArray = Nothing
            Try
                annots = page.Elements.GetArray("/Annots")
            Catch
                Return 0
            End Try
            If annots Is Nothing OrElse annots.Elements.Count = 0 Then
                Return 0
            End If

            Dim removed As Integer = 0
            ' The loop walks backwards so that RemoveAt does not shift the indexes still to be
            ' visited.
            For index As Integer = annots.Elements.Count - 1 To 0 Step -1
                Dim dict = ResolveDictionary(annots.Elements(index))
                If dict Is Nothing Then
                    Continue For
                End If

                Dim subtype As String = String.Empty
                Try
                    subtype = dict.Elements.GetName("/Subtype")
                Catch
                    subtype = String.Empty
                End Try

                If String.Equals(subtype, "/Watermark", StringComparison.OrdinalIgnoreCase) Then
                    annots.Elements.RemoveAt(index)
                    removed += 1
                End If
            Next

            Return removed
        End Function

        ''' <summary>
        ''' Follows a reference to its target, or takes a direct dictionary as it is. Returns
        ''' Nothing for any other item.
        ''' </summary>
        Private Shared Function ResolveDictionary(item As PdfItem) As PdfDictionary
            If item Is Nothing Then
                Return Nothing
            End If

            Dim reference = TryCast(item, PdfReference)
            If reference IsNot Nothing Then
                Return TryCast(reference.Value, PdfDictionary)
            End If

            Return TryCast(item, PdfDictionary)
        End Function
    End Class
End Namespace
