Namespace Forms
    Partial Class FrmPrintPdf

        Private ReadOnly _cmbPrinter As New ComboBox()
        Private ReadOnly _btnProperties As New Button()
        Private ReadOnly _numCopies As New NumericUpDown()
        Private ReadOnly _radAll As New RadioButton()
        Private ReadOnly _radCurrent As New RadioButton()
        Private ReadOnly _radSelected As New RadioButton()
        Private ReadOnly _radRange As New RadioButton()
        Private ReadOnly _numFrom As New NumericUpDown()
        Private ReadOnly _numTo As New NumericUpDown()
        Private ReadOnly _cmbParity As New ComboBox()
        Private ReadOnly _cmbPaper As New ComboBox()
        Private ReadOnly _chkLandscape As New CheckBox()
        Private ReadOnly _previewPanel As New Panel()
        Private ReadOnly _lblPreviewPage As New Label()
        Private ReadOnly _btnPrev As New Button()
        Private ReadOnly _btnNext As New Button()
        Private ReadOnly _btnPrint As New Button()
        Private ReadOnly _btnCancel As New Button()
        Private ReadOnly _lblSummary As New Label()

    End Class
End Namespace
