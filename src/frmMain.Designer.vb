<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblSourceServer = New System.Windows.Forms.Label()
        Me.txtSourceServer = New System.Windows.Forms.TextBox()
        Me.lblSourceData = New System.Windows.Forms.Label()
        Me.txtSourceData = New System.Windows.Forms.TextBox()
        Me.lblSourceImageServer = New System.Windows.Forms.Label()
        Me.txtSourceImageServer = New System.Windows.Forms.TextBox()
        Me.lblSourceImageData = New System.Windows.Forms.Label()
        Me.txtSourceImageData = New System.Windows.Forms.TextBox()
        Me.lblSourceText = New System.Windows.Forms.Label()
        Me.txtSourceText = New System.Windows.Forms.TextBox()
        Me.lblDestServer = New System.Windows.Forms.Label()
        Me.txtDestServer = New System.Windows.Forms.TextBox()
        Me.lblDestDatabase = New System.Windows.Forms.Label()
        Me.txtDestDatabase = New System.Windows.Forms.TextBox()
        Me.lblLogFolder = New System.Windows.Forms.Label()
        Me.txtLogFolder = New System.Windows.Forms.TextBox()
        Me.lblSrcImages = New System.Windows.Forms.Label()
        Me.txtSrcImages = New System.Windows.Forms.TextBox()
        Me.lblImageDest = New System.Windows.Forms.Label()
        Me.txtImageDest = New System.Windows.Forms.TextBox()
        Me.lblTiffsSplit = New System.Windows.Forms.Label()
        Me.txtTiffsSplit = New System.Windows.Forms.TextBox()
        Me.lblDate = New System.Windows.Forms.Label()
        Me.txtDate = New System.Windows.Forms.TextBox()
        Me.lblStartDoc = New System.Windows.Forms.Label()
        Me.txtStartDoc = New System.Windows.Forms.TextBox()
        Me.lblDepartments = New System.Windows.Forms.Label()
        Me.cboDepartments = New System.Windows.Forms.ComboBox()
        Me.radCopy = New System.Windows.Forms.RadioButton()
        Me.radCopySkip = New System.Windows.Forms.RadioButton()
        Me.radMove = New System.Windows.Forms.RadioButton()
        Me.chkDeleteMultipage = New System.Windows.Forms.CheckBox()
        Me.chkRedact = New System.Windows.Forms.CheckBox()
        Me.lblConversions = New System.Windows.Forms.Label()
        Me.lstConversions = New System.Windows.Forms.CheckedListBox()
        Me.btnConvert = New System.Windows.Forms.Button()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.prgStatus = New System.Windows.Forms.ProgressBar()
        Me.txtLog = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'labels and boxes of the settings, one row each
        '
        Me.lblSourceServer.Location = New System.Drawing.Point(12, 15)
        Me.lblSourceServer.Size = New System.Drawing.Size(150, 20)
        Me.lblSourceServer.Text = "Source server"
        Me.txtSourceServer.Location = New System.Drawing.Point(165, 12)
        Me.txtSourceServer.Size = New System.Drawing.Size(300, 20)
        Me.lblSourceData.Location = New System.Drawing.Point(12, 42)
        Me.lblSourceData.Size = New System.Drawing.Size(150, 20)
        Me.lblSourceData.Text = "Source database"
        Me.txtSourceData.Location = New System.Drawing.Point(165, 39)
        Me.txtSourceData.Size = New System.Drawing.Size(300, 20)
        Me.lblSourceImageServer.Location = New System.Drawing.Point(12, 69)
        Me.lblSourceImageServer.Size = New System.Drawing.Size(150, 20)
        Me.lblSourceImageServer.Text = "Source image server"
        Me.txtSourceImageServer.Location = New System.Drawing.Point(165, 66)
        Me.txtSourceImageServer.Size = New System.Drawing.Size(300, 20)
        Me.lblSourceImageData.Location = New System.Drawing.Point(12, 96)
        Me.lblSourceImageData.Size = New System.Drawing.Size(150, 20)
        Me.lblSourceImageData.Text = "Source image database"
        Me.txtSourceImageData.Location = New System.Drawing.Point(165, 93)
        Me.txtSourceImageData.Size = New System.Drawing.Size(300, 20)
        Me.lblSourceText.Location = New System.Drawing.Point(12, 123)
        Me.lblSourceText.Size = New System.Drawing.Size(150, 20)
        Me.lblSourceText.Text = "Source text (ODBC)"
        Me.txtSourceText.Location = New System.Drawing.Point(165, 120)
        Me.txtSourceText.Size = New System.Drawing.Size(300, 20)
        Me.lblDestServer.Location = New System.Drawing.Point(12, 150)
        Me.lblDestServer.Size = New System.Drawing.Size(150, 20)
        Me.lblDestServer.Text = "Destination server"
        Me.txtDestServer.Location = New System.Drawing.Point(165, 147)
        Me.txtDestServer.Size = New System.Drawing.Size(300, 20)
        Me.lblDestDatabase.Location = New System.Drawing.Point(12, 177)
        Me.lblDestDatabase.Size = New System.Drawing.Size(150, 20)
        Me.lblDestDatabase.Text = "Destination database"
        Me.txtDestDatabase.Location = New System.Drawing.Point(165, 174)
        Me.txtDestDatabase.Size = New System.Drawing.Size(300, 20)
        Me.lblLogFolder.Location = New System.Drawing.Point(12, 204)
        Me.lblLogFolder.Size = New System.Drawing.Size(150, 20)
        Me.lblLogFolder.Text = "Log folder"
        Me.txtLogFolder.Location = New System.Drawing.Point(165, 201)
        Me.txtLogFolder.Size = New System.Drawing.Size(300, 20)
        Me.lblSrcImages.Location = New System.Drawing.Point(12, 231)
        Me.lblSrcImages.Size = New System.Drawing.Size(150, 20)
        Me.lblSrcImages.Text = "Source images"
        Me.txtSrcImages.Location = New System.Drawing.Point(165, 228)
        Me.txtSrcImages.Size = New System.Drawing.Size(300, 20)
        Me.lblImageDest.Location = New System.Drawing.Point(12, 258)
        Me.lblImageDest.Size = New System.Drawing.Size(150, 20)
        Me.lblImageDest.Text = "Image destination"
        Me.txtImageDest.Location = New System.Drawing.Point(165, 255)
        Me.txtImageDest.Size = New System.Drawing.Size(300, 20)
        Me.lblTiffsSplit.Location = New System.Drawing.Point(12, 285)
        Me.lblTiffsSplit.Size = New System.Drawing.Size(150, 20)
        Me.lblTiffsSplit.Text = "TIFFs split in advance"
        Me.txtTiffsSplit.Location = New System.Drawing.Point(165, 282)
        Me.txtTiffsSplit.Size = New System.Drawing.Size(60, 20)
        Me.lblDate.Location = New System.Drawing.Point(12, 312)
        Me.lblDate.Size = New System.Drawing.Size(150, 20)
        Me.lblDate.Text = "Only after date"
        Me.txtDate.Location = New System.Drawing.Point(165, 309)
        Me.txtDate.Size = New System.Drawing.Size(120, 20)
        Me.lblStartDoc.Location = New System.Drawing.Point(12, 339)
        Me.lblStartDoc.Size = New System.Drawing.Size(150, 20)
        Me.lblStartDoc.Text = "Start after document"
        Me.txtStartDoc.Location = New System.Drawing.Point(165, 336)
        Me.txtStartDoc.Size = New System.Drawing.Size(120, 20)
        Me.lblDepartments.Location = New System.Drawing.Point(12, 366)
        Me.lblDepartments.Size = New System.Drawing.Size(150, 20)
        Me.lblDepartments.Text = "Department"
        Me.cboDepartments.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDown
        Me.cboDepartments.Location = New System.Drawing.Point(165, 363)
        Me.cboDepartments.Size = New System.Drawing.Size(200, 21)
        '
        'image handling
        '
        Me.radCopy.Checked = True
        Me.radCopy.Location = New System.Drawing.Point(12, 393)
        Me.radCopy.Size = New System.Drawing.Size(140, 20)
        Me.radCopy.Text = "Copy (overwrite)"
        Me.radCopySkip.Location = New System.Drawing.Point(165, 393)
        Me.radCopySkip.Size = New System.Drawing.Size(140, 20)
        Me.radCopySkip.Text = "Copy (skip existing)"
        Me.radMove.Location = New System.Drawing.Point(318, 393)
        Me.radMove.Size = New System.Drawing.Size(140, 20)
        Me.radMove.Text = "Move"
        Me.chkDeleteMultipage.Location = New System.Drawing.Point(12, 418)
        Me.chkDeleteMultipage.Size = New System.Drawing.Size(230, 20)
        Me.chkDeleteMultipage.Text = "Delete multi-page TIFFs after split"
        Me.chkRedact.Location = New System.Drawing.Point(245, 418)
        Me.chkRedact.Size = New System.Drawing.Size(220, 20)
        Me.chkRedact.Text = "Only images with redactions"
        '
        'conversions
        '
        Me.lblConversions.Location = New System.Drawing.Point(485, 15)
        Me.lblConversions.Size = New System.Drawing.Size(150, 20)
        Me.lblConversions.Text = "Conversions"
        Me.lstConversions.CheckOnClick = True
        Me.lstConversions.IntegralHeight = False
        Me.lstConversions.Anchor = CType(System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lstConversions.Items.AddRange(New Object() {"Instruments", "Subdivisions", "Customers", "Documents", "Parties", "Legals", _
            "Related documents", "NIB documents", "Historical index", "Split multi-page TIFFs in advance", "Split TIFFs from export list", _
            "Images", "Redactions", "Births", "Deaths", "Births and deaths", "Marriage licenses", "Fix reject images", _
            "Fix image-only documents", "Mortgage registration numbers", "Documents from image-only", _
            "Changed documents' modified date", "Missing state tax liens"})
        Me.lstConversions.Location = New System.Drawing.Point(485, 39)
        Me.lstConversions.Size = New System.Drawing.Size(295, 372)
        Me.btnConvert.Anchor = CType(System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.btnConvert.Location = New System.Drawing.Point(680, 415)
        Me.btnConvert.Size = New System.Drawing.Size(100, 26)
        Me.btnConvert.Text = "Convert"
        '
        'status, progress and log
        '
        Me.lblStatus.Anchor = CType(System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lblStatus.Location = New System.Drawing.Point(12, 448)
        Me.lblStatus.Size = New System.Drawing.Size(768, 20)
        Me.lblStatus.Text = "Ready"
        Me.prgStatus.Anchor = CType(System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.prgStatus.Location = New System.Drawing.Point(12, 470)
        Me.prgStatus.Size = New System.Drawing.Size(768, 18)
        Me.txtLog.Anchor = CType(System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.txtLog.Location = New System.Drawing.Point(12, 496)
        Me.txtLog.Multiline = True
        Me.txtLog.ReadOnly = True
        Me.txtLog.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtLog.Size = New System.Drawing.Size(768, 192)
        '
        'frmMain
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(792, 700)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblSourceServer, Me.txtSourceServer, Me.lblSourceData, Me.txtSourceData, _
            Me.lblSourceImageServer, Me.txtSourceImageServer, Me.lblSourceImageData, Me.txtSourceImageData, Me.lblSourceText, Me.txtSourceText, _
            Me.lblDestServer, Me.txtDestServer, Me.lblDestDatabase, Me.txtDestDatabase, Me.lblLogFolder, Me.txtLogFolder, _
            Me.lblSrcImages, Me.txtSrcImages, Me.lblImageDest, Me.txtImageDest, Me.lblTiffsSplit, Me.txtTiffsSplit, _
            Me.lblDate, Me.txtDate, Me.lblStartDoc, Me.txtStartDoc, Me.lblDepartments, Me.cboDepartments, _
            Me.radCopy, Me.radCopySkip, Me.radMove, Me.chkDeleteMultipage, Me.chkRedact, _
            Me.lblConversions, Me.lstConversions, Me.btnConvert, Me.lblStatus, Me.prgStatus, Me.txtLog})
        Me.MinimumSize = New System.Drawing.Size(640, 560)
        Me.Name = "frmMain"
        Me.Text = "WelvoVio"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents lblSourceServer As System.Windows.Forms.Label
    Friend WithEvents txtSourceServer As System.Windows.Forms.TextBox
    Friend WithEvents lblSourceData As System.Windows.Forms.Label
    Friend WithEvents txtSourceData As System.Windows.Forms.TextBox
    Friend WithEvents lblSourceImageServer As System.Windows.Forms.Label
    Friend WithEvents txtSourceImageServer As System.Windows.Forms.TextBox
    Friend WithEvents lblSourceImageData As System.Windows.Forms.Label
    Friend WithEvents txtSourceImageData As System.Windows.Forms.TextBox
    Friend WithEvents lblSourceText As System.Windows.Forms.Label
    Friend WithEvents txtSourceText As System.Windows.Forms.TextBox
    Friend WithEvents lblDestServer As System.Windows.Forms.Label
    Friend WithEvents txtDestServer As System.Windows.Forms.TextBox
    Friend WithEvents lblDestDatabase As System.Windows.Forms.Label
    Friend WithEvents txtDestDatabase As System.Windows.Forms.TextBox
    Friend WithEvents lblLogFolder As System.Windows.Forms.Label
    Friend WithEvents txtLogFolder As System.Windows.Forms.TextBox
    Friend WithEvents lblSrcImages As System.Windows.Forms.Label
    Friend WithEvents txtSrcImages As System.Windows.Forms.TextBox
    Friend WithEvents lblImageDest As System.Windows.Forms.Label
    Friend WithEvents txtImageDest As System.Windows.Forms.TextBox
    Friend WithEvents lblTiffsSplit As System.Windows.Forms.Label
    Friend WithEvents txtTiffsSplit As System.Windows.Forms.TextBox
    Friend WithEvents lblDate As System.Windows.Forms.Label
    Friend WithEvents txtDate As System.Windows.Forms.TextBox
    Friend WithEvents lblStartDoc As System.Windows.Forms.Label
    Friend WithEvents txtStartDoc As System.Windows.Forms.TextBox
    Friend WithEvents lblDepartments As System.Windows.Forms.Label
    Friend WithEvents cboDepartments As System.Windows.Forms.ComboBox
    Friend WithEvents radCopy As System.Windows.Forms.RadioButton
    Friend WithEvents radCopySkip As System.Windows.Forms.RadioButton
    Friend WithEvents radMove As System.Windows.Forms.RadioButton
    Friend WithEvents chkDeleteMultipage As System.Windows.Forms.CheckBox
    Friend WithEvents chkRedact As System.Windows.Forms.CheckBox
    Friend WithEvents lblConversions As System.Windows.Forms.Label
    Friend WithEvents lstConversions As System.Windows.Forms.CheckedListBox
    Friend WithEvents btnConvert As System.Windows.Forms.Button
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents prgStatus As System.Windows.Forms.ProgressBar
    Friend WithEvents txtLog As System.Windows.Forms.TextBox
End Class
