<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        toolStripMain = New ToolStrip()
        btnOpenPdf = New ToolStripButton()
        btnAddPdf = New ToolStripButton()
        btnImagesToPdf = New ToolStripButton()
        btnSaveAsPdf = New ToolStripButton()
        btnExportImages = New ToolStripButton()
        btnPrint = New ToolStripButton()
        btnFullScreen = New ToolStripButton()
        btnSetDefaultApp = New ToolStripButton()
        toolStripSeparator1 = New ToolStripSeparator()
        btnDeletePages = New ToolStripButton()
        btnMoveUp = New ToolStripButton()
        btnMoveDown = New ToolStripButton()
        btnRotate90 = New ToolStripButton()
        btnRotate180 = New ToolStripButton()
        btnRotate270 = New ToolStripButton()
        toolStripSeparator2 = New ToolStripSeparator()
        btnPrevPage = New ToolStripButton()
        txtCurrentPage = New ToolStripTextBox()
        lblPageSeparator = New ToolStripLabel()
        lblPageCount = New ToolStripLabel()
        btnNextPage = New ToolStripButton()
        toolStripSeparator3 = New ToolStripSeparator()
        lblViewMode = New ToolStripLabel()
        cboViewMode = New ToolStripComboBox()
        lblZoom = New ToolStripLabel()
        cboZoom = New ToolStripComboBox()
        splitMain = New SplitContainer()
        lstPages = New ListBox()
        panelPreviewHost = New Panel()
        picPreview = New PictureBox()
        statusMain = New StatusStrip()
        lblStatus = New ToolStripStatusLabel()
        toolStripMain.SuspendLayout()
        CType(splitMain, ComponentModel.ISupportInitialize).BeginInit()
        splitMain.Panel1.SuspendLayout()
        splitMain.Panel2.SuspendLayout()
        splitMain.SuspendLayout()
        panelPreviewHost.SuspendLayout()
        CType(picPreview, ComponentModel.ISupportInitialize).BeginInit()
        statusMain.SuspendLayout()
        SuspendLayout()
        ' 
        ' toolStripMain
        ' 
        toolStripMain.GripStyle = ToolStripGripStyle.Hidden
        toolStripMain.ImageScalingSize = New Size(20, 20)
        toolStripMain.Items.AddRange(New ToolStripItem() {btnOpenPdf, btnAddPdf, btnImagesToPdf, btnSaveAsPdf, btnExportImages, btnPrint, btnFullScreen, btnSetDefaultApp, toolStripSeparator1, btnDeletePages, btnMoveUp, btnMoveDown, btnRotate90, btnRotate180, btnRotate270, toolStripSeparator2, btnPrevPage, txtCurrentPage, lblPageSeparator, lblPageCount, btnNextPage, toolStripSeparator3, lblViewMode, cboViewMode, lblZoom, cboZoom})
        toolStripMain.Location = New Point(0, 0)
        toolStripMain.Name = "toolStripMain"
        toolStripMain.Padding = New Padding(4, 2, 4, 2)
        toolStripMain.Size = New Size(1400, 35)
        toolStripMain.TabIndex = 0
        ' 
        ' btnOpenPdf
        ' 
        btnOpenPdf.DisplayStyle = ToolStripItemDisplayStyle.Text
        btnOpenPdf.Name = "btnOpenPdf"
        btnOpenPdf.Size = New Size(61, 28)
        btnOpenPdf.Text = "Open PDF"
        ' 
        ' btnAddPdf
        ' 
        btnAddPdf.DisplayStyle = ToolStripItemDisplayStyle.Text
        btnAddPdf.Name = "btnAddPdf"
        btnAddPdf.Size = New Size(76, 28)
        btnAddPdf.Text = "Merge PDF"
        ' 
        ' btnImagesToPdf
        ' 
        btnImagesToPdf.DisplayStyle = ToolStripItemDisplayStyle.Text
        btnImagesToPdf.Name = "btnImagesToPdf"
        btnImagesToPdf.Size = New Size(95, 28)
        btnImagesToPdf.Text = "Images -> PDF"
        ' 
        ' btnSaveAsPdf
        ' 
        btnSaveAsPdf.DisplayStyle = ToolStripItemDisplayStyle.Text
        btnSaveAsPdf.Name = "btnSaveAsPdf"
        btnSaveAsPdf.Size = New Size(83, 28)
        btnSaveAsPdf.Text = "Save Copy"
        ' 
        ' btnExportImages
        ' 
        btnExportImages.DisplayStyle = ToolStripItemDisplayStyle.Text
        btnExportImages.Name = "btnExportImages"
        btnExportImages.Size = New Size(79, 28)
        btnExportImages.Text = "Export Images"
        ' 
        ' btnPrint
        ' 
        btnPrint.DisplayStyle = ToolStripItemDisplayStyle.Text
        btnPrint.Name = "btnPrint"
        btnPrint.Size = New Size(29, 28)
        btnPrint.Text = "Print"
        ' 
        ' btnFullScreen
        ' 
        btnFullScreen.DisplayStyle = ToolStripItemDisplayStyle.Text
        btnFullScreen.Name = "btnFullScreen"
        btnFullScreen.Size = New Size(72, 28)
        btnFullScreen.Text = "Full Screen"
        ' 
        ' btnSetDefaultApp
        ' 
        btnSetDefaultApp.DisplayStyle = ToolStripItemDisplayStyle.Text
        btnSetDefaultApp.Name = "btnSetDefaultApp"
        btnSetDefaultApp.Size = New Size(103, 28)
        btnSetDefaultApp.Text = "Set Default App"
        ' 
        ' btnDeletePages
        ' 
        btnDeletePages.DisplayStyle = ToolStripItemDisplayStyle.Text
        btnDeletePages.Name = "btnDeletePages"
        btnDeletePages.Size = New Size(72, 28)
        btnDeletePages.Text = "Delete Pages"
        ' 
        ' btnMoveUp
        ' 
        btnMoveUp.DisplayStyle = ToolStripItemDisplayStyle.Text
        btnMoveUp.Name = "btnMoveUp"
        btnMoveUp.Size = New Size(32, 28)
        btnMoveUp.Text = "Up"
        ' 
        ' btnMoveDown
        ' 
        btnMoveDown.DisplayStyle = ToolStripItemDisplayStyle.Text
        btnMoveDown.Name = "btnMoveDown"
        btnMoveDown.Size = New Size(38, 28)
        btnMoveDown.Text = "Down"
        ' 
        ' btnRotate90
        ' 
        btnRotate90.DisplayStyle = ToolStripItemDisplayStyle.Text
        btnRotate90.Name = "btnRotate90"
        btnRotate90.Size = New Size(56, 28)
        btnRotate90.Text = "Rotate 90"
        ' 
        ' btnRotate180
        ' 
        btnRotate180.DisplayStyle = ToolStripItemDisplayStyle.Text
        btnRotate180.Name = "btnRotate180"
        btnRotate180.Size = New Size(63, 28)
        btnRotate180.Text = "Rotate 180"
        ' 
        ' btnRotate270
        ' 
        btnRotate270.DisplayStyle = ToolStripItemDisplayStyle.Text
        btnRotate270.Name = "btnRotate270"
        btnRotate270.Size = New Size(63, 28)
        btnRotate270.Text = "Rotate 270"
        ' 
        ' btnPrevPage
        ' 
        btnPrevPage.DisplayStyle = ToolStripItemDisplayStyle.Text
        btnPrevPage.Name = "btnPrevPage"
        btnPrevPage.Size = New Size(29, 28)
        btnPrevPage.Text = "<"
        ' 
        ' txtCurrentPage
        ' 
        txtCurrentPage.Name = "txtCurrentPage"
        txtCurrentPage.Size = New Size(50, 31)
        txtCurrentPage.Text = "0"
        ' 
        ' lblPageSeparator
        ' 
        lblPageSeparator.Name = "lblPageSeparator"
        lblPageSeparator.Size = New Size(12, 28)
        lblPageSeparator.Text = "/"
        ' 
        ' lblPageCount
        ' 
        lblPageCount.Name = "lblPageCount"
        lblPageCount.Size = New Size(15, 28)
        lblPageCount.Text = "0"
        ' 
        ' btnNextPage
        ' 
        btnNextPage.DisplayStyle = ToolStripItemDisplayStyle.Text
        btnNextPage.Name = "btnNextPage"
        btnNextPage.Size = New Size(29, 28)
        btnNextPage.Text = ">"
        ' 
        ' lblViewMode
        ' 
        lblViewMode.Name = "lblViewMode"
        lblViewMode.Size = New Size(54, 28)
        lblViewMode.Text = "View"
        ' 
        ' cboViewMode
        ' 
        cboViewMode.DropDownStyle = ComboBoxStyle.DropDownList
        cboViewMode.Name = "cboViewMode"
        cboViewMode.Size = New Size(140, 31)
        ' 
        ' lblZoom
        ' 
        lblZoom.Name = "lblZoom"
        lblZoom.Size = New Size(44, 28)
        lblZoom.Text = "Zoom"
        ' 
        ' cboZoom
        ' 
        cboZoom.Name = "cboZoom"
        cboZoom.Size = New Size(90, 31)
        ' 
        ' splitMain
        ' 
        splitMain.Dock = DockStyle.Fill
        splitMain.FixedPanel = FixedPanel.Panel1
        splitMain.Location = New Point(0, 35)
        splitMain.Name = "splitMain"
        ' 
        ' splitMain.Panel1
        ' 
        splitMain.Panel1.Controls.Add(lstPages)
        splitMain.Panel1.Padding = New Padding(6)
        ' 
        ' splitMain.Panel2
        ' 
        splitMain.Panel2.Controls.Add(panelPreviewHost)
        splitMain.Panel2.Padding = New Padding(6)
        splitMain.Size = New Size(1400, 667)
        splitMain.SplitterDistance = 300
        splitMain.TabIndex = 1
        ' 
        ' lstPages
        ' 
        lstPages.AllowDrop = True
        lstPages.Dock = DockStyle.Fill
        lstPages.DrawMode = DrawMode.OwnerDrawVariable
        lstPages.FormattingEnabled = True
        lstPages.IntegralHeight = False
        lstPages.Location = New Point(6, 6)
        lstPages.Name = "lstPages"
        lstPages.SelectionMode = SelectionMode.MultiExtended
        lstPages.Size = New Size(288, 655)
        lstPages.TabIndex = 0
        ' 
        ' panelPreviewHost
        ' 
        panelPreviewHost.AutoScroll = True
        panelPreviewHost.BackColor = Color.FromArgb(CByte(245), CByte(245), CByte(245))
        panelPreviewHost.Controls.Add(picPreview)
        panelPreviewHost.Dock = DockStyle.Fill
        panelPreviewHost.Location = New Point(6, 6)
        panelPreviewHost.Name = "panelPreviewHost"
        panelPreviewHost.Size = New Size(1078, 655)
        panelPreviewHost.TabIndex = 0
        ' 
        ' picPreview
        ' 
        picPreview.BackColor = Color.White
        picPreview.BorderStyle = BorderStyle.FixedSingle
        picPreview.Location = New Point(24, 24)
        picPreview.Name = "picPreview"
        picPreview.Size = New Size(800, 1000)
        picPreview.SizeMode = PictureBoxSizeMode.AutoSize
        picPreview.TabIndex = 0
        picPreview.TabStop = False
        ' 
        ' statusMain
        ' 
        statusMain.ImageScalingSize = New Size(20, 20)
        statusMain.Items.AddRange(New ToolStripItem() {lblStatus})
        statusMain.Location = New Point(0, 702)
        statusMain.Name = "statusMain"
        statusMain.Size = New Size(1400, 26)
        statusMain.TabIndex = 2
        statusMain.Text = "StatusStrip1"
        ' 
        ' lblStatus
        ' 
        lblStatus.Name = "lblStatus"
        lblStatus.Size = New Size(106, 20)
        lblStatus.Text = "Ready"
        ' 
        ' Form1
        ' 
        AutoScaleDimensions = New SizeF(8F, 20F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1400, 728)
        Controls.Add(splitMain)
        Controls.Add(statusMain)
        Controls.Add(toolStripMain)
        KeyPreview = True
        MinimumSize = New Size(1200, 720)
        Name = "Form1"
        StartPosition = FormStartPosition.CenterScreen
        Text = AppDisplayName
        toolStripMain.ResumeLayout(False)
        toolStripMain.PerformLayout()
        splitMain.Panel1.ResumeLayout(False)
        splitMain.Panel2.ResumeLayout(False)
        CType(splitMain, ComponentModel.ISupportInitialize).EndInit()
        splitMain.ResumeLayout(False)
        panelPreviewHost.ResumeLayout(False)
        CType(picPreview, ComponentModel.ISupportInitialize).EndInit()
        statusMain.ResumeLayout(False)
        statusMain.PerformLayout()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents toolStripMain As ToolStrip
    Friend WithEvents btnOpenPdf As ToolStripButton
    Friend WithEvents btnAddPdf As ToolStripButton
    Friend WithEvents btnImagesToPdf As ToolStripButton
    Friend WithEvents btnSaveAsPdf As ToolStripButton
    Friend WithEvents btnExportImages As ToolStripButton
    Friend WithEvents btnPrint As ToolStripButton
    Friend WithEvents btnFullScreen As ToolStripButton
    Friend WithEvents btnSetDefaultApp As ToolStripButton
    Friend WithEvents toolStripSeparator1 As ToolStripSeparator
    Friend WithEvents btnDeletePages As ToolStripButton
    Friend WithEvents btnMoveUp As ToolStripButton
    Friend WithEvents btnMoveDown As ToolStripButton
    Friend WithEvents btnRotate90 As ToolStripButton
    Friend WithEvents btnRotate180 As ToolStripButton
    Friend WithEvents btnRotate270 As ToolStripButton
    Friend WithEvents toolStripSeparator2 As ToolStripSeparator
    Friend WithEvents btnPrevPage As ToolStripButton
    Friend WithEvents txtCurrentPage As ToolStripTextBox
    Friend WithEvents lblPageSeparator As ToolStripLabel
    Friend WithEvents lblPageCount As ToolStripLabel
    Friend WithEvents btnNextPage As ToolStripButton
    Friend WithEvents toolStripSeparator3 As ToolStripSeparator
    Friend WithEvents lblViewMode As ToolStripLabel
    Friend WithEvents cboViewMode As ToolStripComboBox
    Friend WithEvents lblZoom As ToolStripLabel
    Friend WithEvents cboZoom As ToolStripComboBox
    Friend WithEvents splitMain As SplitContainer
    Friend WithEvents lstPages As ListBox
    Friend WithEvents panelPreviewHost As Panel
    Friend WithEvents picPreview As PictureBox
    Friend WithEvents statusMain As StatusStrip
    Friend WithEvents lblStatus As ToolStripStatusLabel

End Class
