' Redirects PDFium's font lookups for Chinese fonts to fonts installed on this machine.
' EnsureInstalled reads the library's default system font info table and keeps its original
' MapFont callback as a managed delegate. It then overwrites that slot with MapFontWithCjkAliases
' and registers the table again. Each later lookup asks ResolveSubstitute whether the charset or
' face name points to a traditional or simplified Chinese font, tries the original callback with
' an installed substitute, and otherwise falls back to the requested face.
Imports System.Runtime.InteropServices

Namespace Services
Public NotInheritable Class PdfiumCjkFontMapper
    Private Const FXFONT_GB2312_CHARSET As Integer = &H86
    Private Const FXFONT_CHINESEBIG5_CHARSET As Integer = &H88

    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function MapFontDelegate(pThis As IntPtr, weight As Integer, bItalic As Integer,
                                              charset As Integer, pitchFamily As Integer,
                                              face As IntPtr, bExact As IntPtr) As IntPtr

    ''' <summary>
    ''' This structure mirrors the native system font info table field by field. The order must
    ''' match, because the MapFont offset written in EnsureInstalled is computed from this layout.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure FpdfSysFontInfoLayout
        Public Version As Integer
        Public Release As IntPtr
        Public EnumFonts As IntPtr
        Public MapFont As IntPtr
        Public GetFont As IntPtr
        Public GetFontData As IntPtr
        Public GetFaceName As IntPtr
        Public GetFontCharset As IntPtr
        Public DeleteFont As IntPtr
    End Structure

    <DllImport("pdfium.dll", CallingConvention:=CallingConvention.Cdecl, EntryPoint:="FPDF_GetDefaultSystemFontInfo")>
    Private Shared Function FPDF_GetDefaultSystemFontInfo() As IntPtr
    End Function

    <DllImport("pdfium.dll", CallingConvention:=CallingConvention.Cdecl, EntryPoint:="FPDF_SetSystemFontInfo")>
    Private Shared Sub FPDF_SetSystemFontInfo(fontInfo As IntPtr)
    End Sub

    Private Shared ReadOnly SyncRoot As New Object()
    Private Shared _attempted As Boolean
    Private Shared _installed As Boolean
    Private Shared _defaultInfo As IntPtr = IntPtr.Zero
    Private Shared _originalMapFont As MapFontDelegate
    ''' <summary>
    ''' Both delegates are held in static fields so they are not collected while native code still
    ''' holds their function pointers.
    ''' </summary>
    Private Shared _replacementMapFont As MapFontDelegate

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property IsInstalled As Boolean
        Get
            Return _installed
        End Get
    End Property

    Public Shared Function EnsureInstalled() As Boolean
        ' This is a double-checked lock. The unlocked read skips locking after the first attempt,
        ' and the read inside the lock stops a racing caller from patching the table twice.
        ' Finally marks the attempt on every exit path, so a failure is never retried.
        If _attempted Then Return _installed

        SyncLock SyncRoot
            If _attempted Then Return _installed

            Try
                _defaultInfo = FPDF_GetDefaultSystemFontInfo()
                If _defaultInfo = IntPtr.Zero Then
                    _installed = False
                    Return False
                End If

                Dim layout As FpdfSysFontInfoLayout = Marshal.PtrToStructure(Of FpdfSysFontInfoLayout)(_defaultInfo)
                If layout.MapFont = IntPtr.Zero Then
                    _installed = False
                    Return False
                End If

                _originalMapFont = Marshal.GetDelegateForFunctionPointer(Of MapFontDelegate)(layout.MapFont)
                _replacementMapFont = AddressOf MapFontWithCjkAliases

                Dim replacementPtr = Marshal.GetFunctionPointerForDelegate(Of MapFontDelegate)(_replacementMapFont)
                Dim mapFontOffset = Marshal.OffsetOf(Of FpdfSysFontInfoLayout)("MapFont").ToInt32()
                Marshal.WriteIntPtr(_defaultInfo, mapFontOffset, replacementPtr)

                FPDF_SetSystemFontInfo(_defaultInfo)
                _installed = True
                Return True
            Catch
                _installed = False
                Return False
            Finally
                _attempted = True
            End Try
        End SyncLock
    End Function

    Private Shared Function MapFontWithCjkAliases(pThis As IntPtr, weight As Integer, bItalic As Integer,
                                                  charset As Integer, pitchFamily As Integer,
                                                  face As IntPtr, bExact As IntPtr) As IntPtr
        If _originalMapFont Is Nothing Then Return IntPtr.Zero

        Dim requestedFace As String = String.Empty
        ' Exceptions are caught here instead of being allowed to unwind into the native caller. A
        ' null face pointer yields Nothing, and so an empty name.
        Try
            requestedFace = If(Marshal.PtrToStringAnsi(face), String.Empty)
        Catch
            requestedFace = String.Empty
        End Try

        Dim substitute As String = ResolveSubstitute(requestedFace, charset)
        If Not String.IsNullOrWhiteSpace(substitute) Then
            Dim substitutePtr As IntPtr = IntPtr.Zero
            Try
                ' The exact-match output is set to zero before the substitute lookup; the original
                ' callback receives the same pointer and may write it again.
                If bExact <> IntPtr.Zero Then
                    Marshal.WriteInt32(bExact, 0)
                End If

                ' The name is copied into unmanaged ANSI memory for the native call. Finally frees
                ' it once that call has returned, including on the early return with a result.
                substitutePtr = Marshal.StringToHGlobalAnsi(substitute)
                Dim mapped = _originalMapFont.Invoke(pThis, weight, bItalic, charset, pitchFamily, substitutePtr, bExact)
                If mapped <> IntPtr.Zero Then Return mapped
            Catch
            Finally
                If substitutePtr <> IntPtr.Zero Then
                    Marshal.FreeHGlobal(substitutePtr)
                End If
            End Try
        End If

        ' This path is reached when no substitute applies, when the substitute maps to nothing, or
        ' when that call threw; the requested face pointer is passed on unchanged.
        Try
            Return _originalMapFont.Invoke(pThis, weight, bItalic, charset, pitchFamily, face, bExact)
        Catch
            Return IntPtr.Zero
        End Try
    End Function

    Private Shared Function ResolveSubstitute(face As String, charset As Integer) As String
        Dim normalized As String = If(face, String.Empty).ToLowerInvariant()
        ' Traditional is tested first, so a face such as "MingLiU" requested with the GB2312
        ' charset still gets a traditional font. Example: face "STSong-Light" with charset 0
        ' lowercases to "stsong-light", misses every test here, and matches "stsong" below.
        If charset = FXFONT_CHINESEBIG5_CHARSET _
            OrElse normalized.Contains("msung") _
            OrElse normalized.Contains("mingliu") _
            OrElse normalized.Contains("big5") _
            OrElse normalized.Contains("eten") _
            OrElse normalized.Contains("cns1") Then
            Return CjkTextSupport.ResolveTraditionalPdfFont()
        End If

        If charset = FXFONT_GB2312_CHARSET _
            OrElse normalized.Contains("stsong") _
            OrElse normalized.Contains("simsun") _
            OrElse normalized.Contains("gb2312") _
            OrElse normalized.Contains("gb1") Then
            Return CjkTextSupport.ResolveSimplifiedPdfFont()
        End If

        Return String.Empty
    End Function
End Class
End Namespace
