' Stand-in: PDFsharp 6.2.4 finds fonts only in the Windows font folder. On Linux this resolver
' asks fontconfig (fc-match) for the file that best matches a family and style, and hands
' PDFsharp that file's bytes. Windows keeps PDFsharp's own resolver.
Imports PdfSharp.Fonts

Namespace FontconfigFonts
    Public NotInheritable Class FontconfigFontResolver
        Implements IFontResolver

        Private Shared ReadOnly SyncRoot As New Object()
        Private Shared ReadOnly FaceFiles As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Installs the resolver as PDFsharp's fallback once; does nothing on Windows.
        ''' </summary>
        Public Shared Sub Register()
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then Return
            SyncLock SyncRoot
                If GlobalFontSettings.FallbackFontResolver Is Nothing Then
                    GlobalFontSettings.FallbackFontResolver = New FontconfigFontResolver()
                End If
            End SyncLock
        End Sub

        Public Function ResolveTypeface(familyName As String, isBold As Boolean, isItalic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
            Dim style = If(isBold, If(isItalic, "bold:italic", "bold"), If(isItalic, "italic", "regular"))
            Dim faceName = familyName & "|" & style
            SyncLock SyncRoot
                If Not FaceFiles.ContainsKey(faceName) Then
                    Dim file = MatchFile(familyName & ":" & style)
                    If file Is Nothing Then Return Nothing
                    FaceFiles(faceName) = file
                End If
            End SyncLock
            Return New FontResolverInfo(faceName)
        End Function

        Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
            Dim file As String = Nothing
            SyncLock SyncRoot
                If Not FaceFiles.TryGetValue(faceName, file) Then Return Nothing
            End SyncLock
            Return System.IO.File.ReadAllBytes(file)
        End Function

        ''' <summary>
        ''' The first .ttf file fontconfig sorts for the pattern, else the first .otf (PDFsharp
        ''' cannot read .ttc and embeds CFF-based .otf badly).
        ''' </summary>
        Private Shared Function MatchFile(pattern As String) As String
            Try
                Dim info As New ProcessStartInfo("fc-match", "-s -f ""%{file}\n"" """ & pattern.Replace("""", "") & """") With {
                    .UseShellExecute = False,
                    .RedirectStandardOutput = True,
                    .CreateNoWindow = True
                }
                Using process = System.Diagnostics.Process.Start(info)
                    Dim output = process.StandardOutput.ReadToEnd()
                    process.WaitForExit()
                    Dim files = output.Split(ControlChars.Lf).Select(Function(line) line.Trim()).Where(Function(file) System.IO.File.Exists(file)).ToList()
                    For Each ext In {".ttf", ".otf"}
                        Dim match = files.FirstOrDefault(Function(file) Path.GetExtension(file).Equals(ext, StringComparison.OrdinalIgnoreCase))
                        If match IsNot Nothing Then Return match
                    Next
                End Using
            Catch
            End Try
            Return Nothing
        End Function
    End Class
End Namespace
