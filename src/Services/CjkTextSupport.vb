' Chooses font names for text based on which characters it contains and which font families the
' system reports as installed. ContainsCjk decides whether a CJK font is needed at all, and
' ContainsTraditionalChineseHint picks between the two ordered candidate lists. Every lookup ends
' in IsFontInstalled, which checks a set of installed family names that is built once on first
' use. The PDF-specific resolvers walk the same lists but return an empty string when nothing is
' installed, and the PDFium mapper reads that as having no substitute.
Imports System.Drawing
Imports System.Runtime.CompilerServices

Namespace Services
Public NotInheritable Class CjkTextSupport
    ''' <summary>
    ''' The order sets preference: each resolver returns the first installed name, so earlier
    ''' entries win over later ones.
    ''' </summary>
    Private Shared ReadOnly TraditionalCandidates As String() = {
        "PMingLiU",
        "MingLiU",
        "Microsoft JhengHei",
        "Microsoft JhengHei UI",
        "Arial Unicode MS",
        "Microsoft YaHei",
        "SimSun"
    }

    Private Shared ReadOnly SimplifiedCandidates As String() = {
        "SimSun",
        "Microsoft YaHei",
        "Microsoft YaHei UI",
        "Arial Unicode MS",
        "Microsoft JhengHei",
        "PMingLiU"
    }

    ''' <summary>
    ''' The set is filled once, on first access, and compares names case-insensitively. If
    ''' enumeration throws, whatever was added before the failure is kept for the life of the
    ''' process.
    ''' </summary>
    Private Shared ReadOnly InstalledFonts As New Lazy(Of HashSet(Of String))(
        Function()
            Dim installed As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Try
                For Each family In FontFamily.Families
                    installed.Add(family.Name)
                Next
            Catch
            End Try

            Return installed
        End Function)

    Private Sub New()
    End Sub

    Public Shared Function ContainsCjk(text As String) As Boolean
        If String.IsNullOrEmpty(text) Then Return False

        For Each chVal In text
            Dim codePoint = AscW(chVal)
            ' This keeps the value within 0..65535 in case the code unit comes back negative. Text
            ' is read one UTF-16 unit at a time, so surrogate halves never fall in the ranges
            ' below.
            If codePoint < 0 Then codePoint += 65536

            ' The test matches the ideograph blocks and also CJK punctuation and
            ' halfwidth/fullwidth forms, so fullwidth Latin such as U+FF21 counts as CJK too.
            If (codePoint >= &H3400 AndAlso codePoint <= &H4DBF) _
               OrElse (codePoint >= &H4E00 AndAlso codePoint <= &H9FFF) _
               OrElse (codePoint >= &HF900 AndAlso codePoint <= &HFAFF) _
               OrElse (codePoint >= &H3000 AndAlso codePoint <= &H303F) _
               OrElse (codePoint >= &HFF00 AndAlso codePoint <= &HFFEF) Then
                Return True
            End If
        Next

        Return False
    End Function

    Public Shared Function ContainsTraditionalChineseHint(text As String) As Boolean
        If String.IsNullOrEmpty(text) Then Return False

        Const TraditionalHints As String = "號體廠備註單據廣東傳真倉庫補料採購貨幣別審核數量預應賣買標準損失"
        ' A single listed character anywhere in the text selects the traditional list; text
        ' without any of them uses the simplified list.
        For Each ch In text
            If TraditionalHints.IndexOf(ch) >= 0 Then Return True
        Next

        Return False
    End Function

    Public Shared Function ResolveFontName(text As String, Optional preferredFont As String = "Arial") As String
        If Not ContainsCjk(text) Then
            Return ResolveInstalledFont(preferredFont, "Arial", "Segoe UI")
        End If

        Dim candidates = If(ContainsTraditionalChineseHint(text), TraditionalCandidates, SimplifiedCandidates)
        For Each fontName In candidates
            If IsFontInstalled(fontName) Then
                Return fontName
            End If
        Next

        ' This is reached only when no CJK candidate is installed. Example: CJK text with
        ' preferredFont "Calibri" on a machine that has no listed font and no "Calibri" returns
        ' "Arial".
        If IsFontInstalled(preferredFont) Then
            Return preferredFont
        End If

        Return "Arial"
    End Function

    Public Shared Function ResolveTraditionalPdfFont() As String
        For Each fontName In TraditionalCandidates
            If IsFontInstalled(fontName) Then
                Return fontName
            End If
        Next

        Return String.Empty
    End Function

    Public Shared Function ResolveSimplifiedPdfFont() As String
        For Each fontName In SimplifiedCandidates
            If IsFontInstalled(fontName) Then
                Return fontName
            End If
        Next

        Return String.Empty
    End Function

    Public Shared Function IsFontInstalled(fontName As String) As Boolean
        If String.IsNullOrWhiteSpace(fontName) Then Return False
        Return InstalledFonts.Value.Contains(fontName.Trim())
    End Function

    Private Shared Function ResolveInstalledFont(ParamArray candidates As String()) As String
        If candidates IsNot Nothing Then
            For Each fontName In candidates
                If IsFontInstalled(fontName) Then
                    Return fontName
                End If
            Next
        End If

        Return "Arial"
    End Function
End Class
End Namespace
