Namespace SignatureServer
Partial Class FormDocument
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer = Nothing

    ''' <summary>
    ''' Clean up any resources being used.
    ''' </summary>
    ''' <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso (components IsNot Nothing) Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormDocument))
        Dim preferences1 As Gnostice.PDFOne.Preferences = New Gnostice.PDFOne.Preferences()
        Dim renderingSettings1 As Gnostice.PDFOne.RenderingSettings = New Gnostice.PDFOne.RenderingSettings()
        Dim imageSettings1 As Gnostice.PDFOne.ImageSettings = New Gnostice.PDFOne.ImageSettings()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.btnKonfiguration = New System.Windows.Forms.ToolStripButton()
        Me.ButtonOpenFile = New System.Windows.Forms.ToolStripButton()
        Me.btnSend = New System.Windows.Forms.ToolStripButton()
        Me.btnEnd = New System.Windows.Forms.ToolStripButton()
        Me.btnDrawing = New System.Windows.Forms.ToolStripButton()
        Me.PdfDocument1 = New Gnostice.PDFOne.PDFDocument()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.ToolStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 470)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(901, 22)
        Me.StatusStrip1.TabIndex = 0
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(901, 24)
        Me.MenuStrip1.TabIndex = 1
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'ToolStrip1
        '
        Me.ToolStrip1.ImageScalingSize = New System.Drawing.Size(32, 32)
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnKonfiguration, Me.ButtonOpenFile, Me.btnSend, Me.btnEnd, Me.btnDrawing})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 24)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(901, 54)
        Me.ToolStrip1.TabIndex = 2
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'btnKonfiguration
        '
        Me.btnKonfiguration.Image = CType(resources.GetObject("btnKonfiguration.Image"), System.Drawing.Image)
        Me.btnKonfiguration.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnKonfiguration.Name = "btnKonfiguration"
        Me.btnKonfiguration.Size = New System.Drawing.Size(63, 51)
        Me.btnKonfiguration.Text = "Konfig"
        Me.btnKonfiguration.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        AddHandler Me.btnKonfiguration.Click, AddressOf Me.btnKonfiguration_Click
        '
        'ButtonOpenFile
        '
        Me.ButtonOpenFile.Image = CType(resources.GetObject("ButtonOpenFile.Image"), System.Drawing.Image)
        Me.ButtonOpenFile.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ButtonOpenFile.Name = "ButtonOpenFile"
        Me.ButtonOpenFile.Size = New System.Drawing.Size(60, 51)
        Me.ButtonOpenFile.Text = "Öffnen"
        Me.ButtonOpenFile.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.ButtonOpenFile.Visible = False
        AddHandler Me.ButtonOpenFile.Click, AddressOf Me.btnDrawing_Click
        '
        'btnSend
        '
        Me.btnSend.Image = CType(resources.GetObject("btnSend.Image"), System.Drawing.Image)
        Me.btnSend.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnSend.Name = "btnSend"
        Me.btnSend.Size = New System.Drawing.Size(69, 51)
        Me.btnSend.Text = "Signieren"
        Me.btnSend.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        AddHandler Me.btnSend.Click, AddressOf Me.ButtonSendMessage
        '
        'btnEnd
        '
        Me.btnEnd.Image = CType(resources.GetObject("btnEnd.Image"), System.Drawing.Image)
        Me.btnEnd.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnEnd.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnEnd.Name = "btnEnd"
        Me.btnEnd.Size = New System.Drawing.Size(52, 51)
        Me.btnEnd.Text = "Ende"
        Me.btnEnd.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnEnd.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        AddHandler Me.btnEnd.Click, AddressOf Me.btnEnd_Click
        '
        'btnDrawing
        '
        Me.btnDrawing.Image = CType(resources.GetObject("btnDrawing.Image"), System.Drawing.Image)
        Me.btnDrawing.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnDrawing.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnDrawing.Name = "btnDrawing"
        Me.btnDrawing.Size = New System.Drawing.Size(60, 51)
        Me.btnDrawing.Text = "Drawing"
        Me.btnDrawing.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnDrawing.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.btnDrawing.Visible = False
        AddHandler Me.btnDrawing.Click, AddressOf Me.EditControlSig
        '
        'PdfDocument1
        '
        Me.PdfDocument1.ApplyFormAppearances = False
        Me.PdfDocument1.AutoPaginate = False
        Me.PdfDocument1.CompressionLevel = 0
        Me.PdfDocument1.CurrentPageNo = 1
        Me.PdfDocument1.DocInfo = CType(resources.GetObject("PdfDocument1.DocInfo"), Gnostice.PDFOne.PDFDocInfo)
        Me.PdfDocument1.Email = CType(resources.GetObject("PdfDocument1.Email"), Gnostice.PDFOne.PDFEmail)
        Me.PdfDocument1.EmailAfterSave = False
        Me.PdfDocument1.ExpandAllBookmarks = False
        Me.PdfDocument1.ExpandBookmarksToLevel = 9
        Me.PdfDocument1.MeasurementUnit = 0
        Me.PdfDocument1.OpenAfterCreate = False
        Me.PdfDocument1.PageLayout = 0
        Me.PdfDocument1.PageMode = Gnostice.PDFOne.PDFPageMode.UseNone
        renderingSettings1.AnnotsRenderingRule = CType(43, Gnostice.PDFOne.ItemsRenderingRule)
        renderingSettings1.FormfieldsRenderingRule = CType(43, Gnostice.PDFOne.ItemsRenderingRule)
        imageSettings1.ColorMode = CType(0, Gnostice.PDFOne.ColorMode)
        renderingSettings1.Image = imageSettings1
        renderingSettings1.ItemsToRender = CType(31, Gnostice.PDFOne.ItemsToRender)
        preferences1.RenderingSettings = renderingSettings1
        Me.PdfDocument1.Preferences = preferences1
        Me.PdfDocument1.PrintAfterCreate = False
        Me.PdfDocument1.Security = CType(resources.GetObject("PdfDocument1.Security"), Gnostice.PDFOne.PDFSecurity)
        Me.PdfDocument1.Version = Gnostice.PDFOne.PDFVersion.Ver1_5
        Me.PdfDocument1.ViewerPreferences = CType(resources.GetObject("PdfDocument1.ViewerPreferences"), Gnostice.PDFOne.PDFViewerPreferences)
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(0, 78)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(901, 392)
        Me.Panel1.TabIndex = 4
        '
        'FormDocument
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(901, 492)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "FormDocument"
        Me.Text = "FormDocument"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Private StatusStrip1 As StatusStrip
    Private MenuStrip1 As MenuStrip
    Private ToolStrip1 As ToolStrip
    Private btnKonfiguration As ToolStripButton
    Private ButtonOpenFile As ToolStripButton
    Private btnSend As ToolStripButton
    Private PdfDocument1 As Gnostice.PDFOne.PDFDocument
    Private btnEnd As ToolStripButton
    Private btnDrawing As ToolStripButton
    Private Panel1 As Panel
End Class
End Namespace
