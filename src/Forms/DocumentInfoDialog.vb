' Shows a PDF's fixed file facts in a summary panel and lets the user edit six metadata fields,
' then hands the result back through GetInfo. The constructor lays out the controls, fills the
' boxes from the source data and only then applies the bilingual captions. GetInfo builds a new
' object and leaves the source untouched, so a cancelled dialog changes nothing.
Imports System.Drawing
Imports System.Windows.Forms
Imports DraviTec.Services

Namespace Forms
    Partial Public NotInheritable Class DocumentInfoDialog

        ''' <summary>
        ''' The data the dialog opened with; it supplies the read-only facts and the initial box
        ''' values.
        ''' </summary>
        Private ReadOnly _source As PdfDocumentInfoData

        Public Sub New(info As PdfDocumentInfoData)
            If info Is Nothing Then
                Throw New ArgumentNullException(NameOf(info))
            End If

            _source = info
            Text = "Thông tin tài liệu"
            StartPosition = FormStartPosition.CenterParent
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            ShowInTaskbar = False
            ClientSize = New Size(620, 570)
            Font = New Font("Segoe UI", 9.5F)
            BackColor = Color.White

            BuildInterface()
            LoadValues()

            ' This runs last, after every control has been added and filled.
            BilingualUi.Apply(Me)
        End Sub

        Public Function GetInfo() As PdfDocumentInfoData
            ' File facts are copied unchanged from the source; only the six metadata values come
            ' from the boxes, trimmed of surrounding spaces, so a box holding only spaces yields
            ' an empty string.
            Return New PdfDocumentInfoData With {
                .FileName = _source.FileName,
                .FullPath = _source.FullPath,
                .FileSizeText = _source.FileSizeText,
                .PageCount = _source.PageCount,
                .PdfVersion = _source.PdfVersion,
                .CreatedText = _source.CreatedText,
                .ModifiedText = _source.ModifiedText,
                .Title = _txtTitle.Text.Trim(),
                .Author = _txtAuthor.Text.Trim(),
                .Subject = _txtSubject.Text.Trim(),
                .Keywords = _txtKeywords.Text.Trim(),
                .Creator = _txtCreator.Text.Trim(),
                .Producer = _txtProducer.Text.Trim()
            }
        End Function

        Private Sub BuildInterface()
            Dim title As New Label() With {
                .Text = "THÔNG TIN TÀI LIỆU PDF",
                .Font = New Font("Segoe UI Semibold", 14.0F, FontStyle.Bold),
                .ForeColor = Color.FromArgb(35, 39, 47),
                .Location = New Point(24, 18),
                .AutoSize = True
            }
            Controls.Add(title)

            Dim summary As New Panel With {
                .Location = New Point(24, 55),
                .Size = New Size(572, 116),
                .BackColor = Color.FromArgb(247, 248, 250),
                .Padding = New Padding(12)
            }
            ' The summary has four lines: file name; page count, size and PDF version; created and
            ' modified times; full path.
            Dim summaryText = BilingualUi.L("Tên file: ", "文件名： ") & _source.FileName & Environment.NewLine &
                BilingualUi.L("Số trang: ", "页数： ") & _source.PageCount.ToString() & BilingualUi.L("     |     Dung lượng: ", "     |     大小： ") & _source.FileSizeText & "     |     " & _source.PdfVersion & Environment.NewLine &
                BilingualUi.L("Tạo: ", "创建： ") & _source.CreatedText & BilingualUi.L("     |     Sửa: ", "     |     修改： ") & _source.ModifiedText & Environment.NewLine &
                BilingualUi.L("Đường dẫn: ", "路径： ") & _source.FullPath
            Dim summaryLabel As New Label() With {
                .Dock = DockStyle.Fill,
                .Text = summaryText,
                .ForeColor = Color.FromArgb(75, 82, 95),
                .Font = New Font("Segoe UI", 8.8F),
                .AutoEllipsis = True
            }
            summary.Controls.Add(summaryLabel)
            Controls.Add(summary)

            ' Rows are 56 pixels apart, putting the six fields at y = 188, 244, 300, 356, 412 and
            ' 468; the last box ends at 495, clear of the buttons at 522.
            Dim y As Integer = 188
            AddField("Tiêu đề", _txtTitle, y)
            y += 56
            AddField("Tác giả", _txtAuthor, y)
            y += 56
            AddField("Chủ đề", _txtSubject, y)
            y += 56
            AddField("Từ khóa", _txtKeywords, y)
            y += 56
            AddField("Ứng dụng tạo", _txtCreator, y)
            y += 56
            AddField("Producer", _txtProducer, y)

            ' With DialogResult set, clicking either button closes a modal dialog with that
            ' result.
            Dim save As New Button() With {
                .Text = "Lưu thông tin",
                .DialogResult = DialogResult.OK,
                .Location = New Point(368, 522),
                .Size = New Size(112, 34),
                .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.FromArgb(198, 42, 35),
                .ForeColor = Color.White
            }
            save.FlatAppearance.BorderSize = 0

            Dim close As New Button() With {
                .Text = "Đóng",
                .DialogResult = DialogResult.Cancel,
                .Location = New Point(488, 522),
                .Size = New Size(108, 34),
                .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.FromArgb(244, 245, 248)
            }
            close.FlatAppearance.BorderColor = Color.FromArgb(220, 223, 229)

            Controls.Add(save)
            Controls.Add(close)
            ' Enter triggers save and Escape triggers close.
            AcceptButton = save
            CancelButton = close
        End Sub

        ''' <summary>
        ''' Places a caption and its box on one row; the caption sits 5 pixels lower to line up with
        ''' the 27-pixel-tall box and ends at 136, leaving a gap before the box at 142, whose right
        ''' edge is 596.
        ''' </summary>
        Private Sub AddField(caption As String, box As TextBox, y As Integer)
            Dim label As New Label() With {
                .Text = caption,
                .Location = New Point(24, y + 5),
                .Size = New Size(112, 24),
                .TextAlign = ContentAlignment.MiddleLeft,
                .ForeColor = Color.FromArgb(65, 70, 80)
            }
            box.Location = New Point(142, y)
            box.Size = New Size(454, 27)
            box.BorderStyle = BorderStyle.FixedSingle
            Controls.Add(label)
            Controls.Add(box)
        End Sub

        ''' <summary>
        ''' Each box is filled from the source; GetInfo later reads these boxes back.
        ''' </summary>
        Private Sub LoadValues()
            _txtTitle.Text = _source.Title
            _txtAuthor.Text = _source.Author
            _txtSubject.Text = _source.Subject
            _txtKeywords.Text = _source.Keywords
            _txtCreator.Text = _source.Creator
            _txtProducer.Text = _source.Producer
        End Sub
    End Class
End Namespace
