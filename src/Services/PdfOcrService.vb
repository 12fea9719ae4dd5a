' Runs Tesseract OCR on a rendered page bitmap and turns each recognized text line into a
' PdfTextObject placed by ratios of the image size. FindTessDataPath locates a tessdata folder and
' GetAvailableLanguages picks a language string from the model files in it; RecognizeLines takes
' both as inputs. RecognizeLines copies the bitmap onto a white 24-bit canvas, saves it as a
' temporary PNG, and has Tesseract process it. For each line it estimates a font size from the box
' height and DPI, and guesses boldness from runs of dark pixels. Every RecognizeLines call runs
' inside one shared lock.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.ExceptionServices
Imports System.Runtime.InteropServices
Imports System.Security
Imports DraviTec.Models
Imports Tesseract

Namespace Services
    Public NotInheritable Class PdfOcrService
        ''' <summary>
        ''' Shared by every RecognizeLines call, so at most one engine and temp-file cycle runs at a
        ''' time in this app domain.
        ''' </summary>
        Private Shared ReadOnly OcrSyncRoot As New Object()

        ''' <summary>
        ''' The class holds only shared members, so it cannot be instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Candidates are checked in order: the app folder, its OCR subfolder, then both Program
        ''' Files Tesseract installs. The first that exists and holds at least one .traineddata file
        ''' wins. When none match it returns an empty string, which GetAvailableLanguages and
        ''' RecognizeLines treat as missing.
        ''' </summary>
        Public Shared Function FindTessDataPath() As String
            Dim candidates As New List(Of String) From {
                Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "tessdata"),
                Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OCR", "tessdata"),
                Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "Tesseract-OCR", "tessdata"),
                Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), "Tesseract-OCR", "tessdata")
            }

            For Each candidate In candidates
                ' The existence check comes first because EnumerateFiles throws on a missing
                ' directory.
                If Directory.Exists(candidate) AndAlso Directory.EnumerateFiles(candidate, "*.traineddata").Any() Then
                    Return candidate
                End If
            Next

            Return String.Empty
        End Function

        ''' <summary>
        ''' Returns a Tesseract language string, where "a+b" loads both models together. For
        ''' example, a folder holding vie, eng and chi_sim with a hint that CjkTextSupport reports
        ''' as CJK but not Traditional gives "chi_sim+eng". If the hint is not reported as CJK, the
        ''' same folder gives "vie+eng". An empty result means no usable folder or model was found.
        ''' </summary>
        Public Shared Function GetAvailableLanguages(tessDataPath As String, Optional textHint As String = Nothing) As String
            If String.IsNullOrWhiteSpace(tessDataPath) OrElse Not Directory.Exists(tessDataPath) Then
                Return String.Empty
            End If

            Dim hasVie = File.Exists(Path.Combine(tessDataPath, "vie.traineddata"))
            Dim hasEng = File.Exists(Path.Combine(tessDataPath, "eng.traineddata"))
            Dim hasChiSim = File.Exists(Path.Combine(tessDataPath, "chi_sim.traineddata"))
            Dim hasChiTra = File.Exists(Path.Combine(tessDataPath, "chi_tra.traineddata"))

            ' This test runs before the general CJK test, so a Traditional hint selects chi_tra
            ' when that model exists. Without chi_tra, the hint can still reach chi_sim below if
            ' ContainsCjk also accepts it.
            If CjkTextSupport.ContainsTraditionalChineseHint(textHint) AndAlso hasChiTra Then
                Return If(hasEng, "chi_tra+eng", "chi_tra")
            End If

            If CjkTextSupport.ContainsCjk(textHint) AndAlso hasChiSim Then
                Return If(hasEng, "chi_sim+eng", "chi_sim")
            End If

            ' Without a CJK match, Vietnamese plus English is the preferred default.
            If hasVie AndAlso hasEng Then
                Return "vie+eng"
            End If

            If hasVie Then
                Return "vie"
            End If

            If hasEng Then
                Return "eng"
            End If

            If hasChiTra Then
                Return "chi_tra"
            End If

            If hasChiSim Then
                Return "chi_sim"
            End If

            ' This is the fallback for any other model, such as "fra.traineddata" giving "fra".
            ' GetFiles does not guarantee an order, so which file is first can vary.
            Dim firstLanguage = Directory.GetFiles(tessDataPath, "*.traineddata").FirstOrDefault()
            If String.IsNullOrWhiteSpace(firstLanguage) Then
                Return String.Empty
            End If

            Return Path.GetFileNameWithoutExtension(firstLanguage)
        End Function

        ''' <summary>
        ''' These attributes let this method's handlers receive failures raised inside native
        ''' Tesseract code, which the runtime otherwise may not deliver to managed catch blocks. The
        ''' method returns one object per non-empty line, with coordinates as 0 to 1 ratios from the
        ''' top-left. sourceDpi, raised to at least 72, sets both the saved image resolution and the
        ''' point-size conversion.
        ''' </summary>
        <SecurityCritical>
        <HandleProcessCorruptedStateExceptions>
        Public Shared Function RecognizeLines(
            bitmap As Bitmap,
            pageIndex As Integer,
            tessDataPath As String,
            languages As String,
            Optional sourceDpi As Single = 220.0F) As List(Of PdfTextObject)

            ' Validation runs before the lock, so bad input fails without waiting on other OCR
            ' calls or creating a temp file.
            If bitmap Is Nothing Then
                Throw New ArgumentNullException(NameOf(bitmap))
            End If

            If String.IsNullOrWhiteSpace(tessDataPath) OrElse Not Directory.Exists(tessDataPath) Then
                Throw New DirectoryNotFoundException("Không tìm thấy thư mục tessdata cho OCR.")
            End If

            If String.IsNullOrWhiteSpace(languages) Then
                Throw New InvalidOperationException("Không tìm thấy dữ liệu ngôn ngữ OCR (*.traineddata).")
            End If

            Dim results As New List(Of PdfTextObject)()
            ' The GUID makes the file name unique per call; the Finally block below removes the
            ' file.
            Dim tempImagePath = Path.Combine(
                Path.GetTempPath(),
                "calrilio_ocr_" & Guid.NewGuid().ToString("N") & ".png"
            )

            SyncLock OcrSyncRoot
                Try
                    ' The copy flattens transparency and unusual pixel formats, and all later size
                    ' math uses its dimensions.
                    Using workingBitmap As Bitmap = CreateSafeOcrBitmap(bitmap)
                        ' The resolution is stored in the saved PNG, so Tesseract reads the page
                        ' at the caller's DPI.
                        workingBitmap.SetResolution(
                            Math.Max(72.0F, sourceDpi),
                            Math.Max(72.0F, sourceDpi)
                        )
                        workingBitmap.Save(tempImagePath, Imaging.ImageFormat.Png)

                        ' A new engine is created and disposed on each call. LstmOnly uses only
                        ' the LSTM recognizer, so the selected traineddata files must contain LSTM
                        ' models.
                        Using engine As New TesseractEngine(
                            tessDataPath,
                            languages,
                            EngineMode.LstmOnly
                        )
                            engine.DefaultPageSegMode = PageSegMode.Auto

                            Using pix = Tesseract.Pix.LoadFromFile(tempImagePath)
                                Using page = engine.Process(pix)
                                    Using iterator = page.GetIterator()
                                        ' Begin moves to the first element, and the Do...Loop
                                        ' While form handles the current line before Next
                                        ' advances.
                                        iterator.Begin()

                                        Do
                                            Dim lineText = iterator.GetText(PageIteratorLevel.TextLine)
                                            Dim rect As Rect
                                            ' Whitespace-only lines, and lines without a bounding
                                            ' box, are skipped.
                                            If Not String.IsNullOrWhiteSpace(lineText) AndAlso iterator.TryGetBoundingBox(PageIteratorLevel.TextLine, rect) Then
                                                lineText = lineText.Trim()

                                                If lineText.Length > 0 Then
                                                    ' Max(1) keeps the ratio divisions below from
                                                    ' dividing by zero.
                                                    Dim width = Math.Max(1, workingBitmap.Width)
                                                    Dim height = Math.Max(1, workingBitmap.Height)

                                                    If width > 0 AndAlso height > 0 Then
                                                        ' Positions are clamped to 0 to 1 and sizes to 0.005
                                                        ' to 1. On a 2000x2600 bitmap, a box at X1=200,
                                                        ' Y1=520, 800 wide and 26 high gives x 0.1, y 0.2,
                                                        ' width 0.4 and height 0.01.
                                                        Dim hRatio = Math.Max(0.005R, Math.Min(1.0R, rect.Height / height))
                                                        Dim resolvedFontName = CjkTextSupport.ResolveFontName(lineText, "Arial")
                                                        ' No Tesseract font attributes are passed here, so
                                                        ' the size always comes from the box height alone.
                                                        Dim resolvedFontSize = ResolveDetectedFontSize(rect.Height, sourceDpi, Nothing)
                                                        Dim looksBold = LooksBoldFromPixels(workingBitmap, rect)
                                                        Dim x = Math.Max(0.0R, Math.Min(1.0R, rect.X1 / width))
                                                        Dim y = Math.Max(0.0R, Math.Min(1.0R, rect.Y1 / height))
                                                        Dim wRatio = Math.Max(0.005R, Math.Min(1.0R, rect.Width / width))

                                                        ' The Source fields repeat the detected ratios, and
                                                        ' the single erase rectangle covers exactly the
                                                        ' detected box.
                                                        results.Add(New PdfTextObject With {
                                                            .PageIndex = pageIndex,
                                                            .Text = lineText,
                                                            .XRatio = x,
                                                            .YRatio = y,
                                                            .WidthRatio = wRatio,
                                                            .HeightRatio = hRatio,
                                                            .FontName = resolvedFontName,
                                                            .FontSize = resolvedFontSize,
                                                            .Bold = looksBold,
                                                            .Italic = False,
                                                            .Underline = False,
                                                            .ForeColor = Color.Black,
                                                            .Role = "OcrText",
                                                            .IsOriginalPdfText = True,
                                                            .IsModified = False,
                                                            .HasSourceBounds = True,
                                                            .SourceXRatio = x,
                                                            .SourceYRatio = y,
                                                            .SourceWidthRatio = wRatio,
                                                            .SourceHeightRatio = hRatio,
                                                            .SourceEraseRects = New List(Of RectangleF) From {
                                                                New RectangleF(CSng(x), CSng(y), CSng(wRatio), CSng(hRatio))
                                                            }
                                                        })
                                                    End If
                                                End If
                                            End If
                                        Loop While iterator.Next(PageIteratorLevel.TextLine)
                                    End Using
                                End Using
                            End Using
                        End Using
                    End Using
                Catch ex As SEHException
                    ' Only SEHException is wrapped; other exceptions propagate unchanged, and in
                    ' every case the Finally block still deletes the temp file.
                    Throw New InvalidOperationException("OCR native gặp lỗi. Hãy thử lại trang hoặc đổi ngôn ngữ OCR. CALRILIO PDF Studio đã chặn lỗi SEH để ứng dụng không bị đóng.", ex)
                Finally
                    ' A cleanup failure is swallowed so it cannot replace the result or hide the
                    ' original exception.
                    Try
                        If System.IO.File.Exists(tempImagePath) Then
                            System.IO.File.Delete(tempImagePath)
                        End If
                    Catch
                        ' Ignore temp file cleanup failure.
                    End Try
                End Try
            End SyncLock

            Return results
        End Function

        ''' <summary>
        ''' Draws the source unscaled at the origin onto a white 24bpp canvas, so transparent areas
        ''' become white. The caller owns the returned bitmap and must dispose it.
        ''' </summary>
        Private Shared Function CreateSafeOcrBitmap(source As Bitmap) As Bitmap
            Dim width = Math.Max(1, source.Width)
            Dim height = Math.Max(1, source.Height)
            Dim working As New Bitmap(width, height, PixelFormat.Format24bppRgb)
            Using g = Graphics.FromImage(working)
                g.Clear(Color.White)
                g.DrawImageUnscaled(source, 0, 0)
            End Using
            Return working
        End Function

        ''' <summary>
        ''' Marks a line bold when its dark strokes are thick in both directions. It averages dark
        ''' pixels per horizontal run, across rows, and per vertical run, down columns, and compares
        ''' both to thresholds that grow with box height. Boxes 2 pixels or smaller in either
        ''' dimension are never bold.
        ''' </summary>
        Private Shared Function LooksBoldFromPixels(bitmap As Bitmap, box As Rect) As Boolean
            If bitmap Is Nothing OrElse box.Width <= 2 OrElse box.Height <= 2 Then
                Return False
            End If

            ' Clips the box to the bitmap so GetPixel stays in range.
            Dim left = Math.Max(0, box.X1)
            Dim top = Math.Max(0, box.Y1)
            Dim right = Math.Min(bitmap.Width - 1, box.X1 + box.Width - 1)
            Dim bottom = Math.Min(bitmap.Height - 1, box.Y1 + box.Height - 1)

            If right <= left OrElse bottom <= top Then
                Return False
            End If

            Dim darkPixels As Long = 0
            Dim horizontalRuns As Long = 0
            Dim verticalRuns As Long = 0

            For y = top To bottom
                Dim inRun = False
                For x = left To right
                    ' Every pixel in the box is read twice through GetPixel, so the cost grows
                    ' with box area.
                    Dim pixel = bitmap.GetPixel(x, y)
                    ' Integer luma with weights 299/587/114 gives 0 to 255; anything below 165
                    ' counts as ink.
                    Dim luminance = (CInt(pixel.R) * 299 + CInt(pixel.G) * 587 + CInt(pixel.B) * 114) \ 1000

                    If luminance < 165 Then
                        darkPixels += 1
                        If Not inRun Then
                            horizontalRuns += 1
                            inRun = True
                        End If
                    Else
                        inRun = False
                    End If
                Next
            Next

            For x = left To right
                Dim inRun = False
                For y = top To bottom
                    Dim pixel = bitmap.GetPixel(x, y)
                    Dim luminance = (CInt(pixel.R) * 299 + CInt(pixel.G) * 587 + CInt(pixel.B) * 114) \ 1000

                    If luminance < 165 Then
                        If Not inRun Then
                            verticalRuns += 1
                            inRun = True
                        End If
                    Else
                        inRun = False
                    End If
                Next
            Next

            ' Fewer than 12 dark pixels, or no runs in one direction, is too little ink to judge.
            If darkPixels < 12 OrElse horizontalRuns = 0 OrElse verticalRuns = 0 Then
                Return False
            End If

            ' For a 30-pixel-high box, the run threshold is max(2.8, 3.6) = 3.6 and the density
            ' threshold is max(3.8, 5.1) = 5.1. With 600 dark pixels, 150 horizontal runs give an
            ' average of 4.0 and 100 vertical runs give 6.0, so the line is bold.
            Dim avgRunLength = darkPixels / horizontalRuns
            Dim density = darkPixels / verticalRuns
            Dim height = Math.Max(1.0R, bottom - top + 1.0R)
            Dim minRunForBold = Math.Max(2.8R, height * 0.12R)
            Dim minDensityForBold = Math.Max(3.8R, height * 0.17R)

            Return avgRunLength >= minRunForBold AndAlso density >= minDensityForBold
        End Function

        ''' <summary>
        ''' At 220 DPI, a 40-pixel box gives 40*72/220 = 13.09, times 0.95 = 12.44 pt. A reported
        ''' size between 5 and 96 replaces this estimate only if it falls within 0.65 to 1.45 of it,
        ''' here 8.09 to 18.04 pt. A null attributes value always yields the estimate.
        ''' </summary>
        Private Shared Function ResolveDetectedFontSize(boxHeight As Integer, sourceDpi As Single, attributes As FontAttributes) As Double
            Dim estimated = Math.Max(1, boxHeight) * 72.0R / Math.Max(72.0F, sourceDpi)
            Dim normalized = Math.Max(5.0R, Math.Min(96.0R, estimated * 0.95R))

            If attributes IsNot Nothing AndAlso attributes.PointSize >= 5 AndAlso attributes.PointSize <= 96 Then
                Dim reported = CDbl(attributes.PointSize)
                If reported >= normalized * 0.65R AndAlso reported <= normalized * 1.45R Then
                    Return Math.Max(5.0R, Math.Min(96.0R, reported))
                End If
            End If

            Return normalized
        End Function

        ''' <summary>
        ''' Maps Tesseract font info to a common font name by testing known substrings in a fixed
        ''' order. For example, "Times_New_Roman_Bold" becomes "times new roman bold" and returns
        ''' Times New Roman. The order matters: a name containing both "arial" and "mono" returns
        ''' Arial.
        ''' </summary>
        Private Shared Function ResolveDetectedFontName(attributes As FontAttributes) As String
            Dim rawName = String.Empty
            Dim isSerif = False
            Dim isMono = False

            If attributes IsNot Nothing AndAlso attributes.FontInfo IsNot Nothing Then
                rawName = If(attributes.FontInfo.Name, String.Empty).Trim().Replace("_", " ")
                isSerif = attributes.FontInfo.IsSerif
                isMono = attributes.FontInfo.IsFixedPitch
            End If

            If Not String.IsNullOrWhiteSpace(rawName) Then
                Dim lowered = rawName.ToLowerInvariant()
                If lowered.Contains("times") Then Return "Times New Roman"
                If lowered.Contains("arial") OrElse lowered.Contains("helvetica") Then Return "Arial"
                If lowered.Contains("calibri") Then Return "Calibri"
                If lowered.Contains("tahoma") Then Return "Tahoma"
                If lowered.Contains("verdana") Then Return "Verdana"
                If lowered.Contains("courier") OrElse lowered.Contains("mono") Then Return "Courier New"

                Try
                    ' Any other name is tried as an installed family. If construction throws, the
                    ' exception is ignored and the serif and mono flags decide, with Arial as the
                    ' last default.
                    Using family As New FontFamily(rawName)
                        Return family.Name
                    End Using
                Catch
                End Try
            End If

            If isMono Then Return "Courier New"
            If isSerif Then Return "Times New Roman"
            Return "Arial"
        End Function
    End Class
End Namespace
