Namespace SignatureServer
Partial Class FormDocumentPDF
    Inherits System.Windows.Forms.Form

    Dim m_components As System.ComponentModel.IContainer = Nothing
    Protected Overrides Sub Dispose(disposing As Boolean)
        If (disposing AndAlso (Not (Me.m_components) Is Nothing)) Then
            Me.m_components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormDocumentPDF))
        Me.panel1 = New System.Windows.Forms.Panel()
        Me.webView = New Microsoft.Web.WebView2.WinForms.WebView2()
        Me.toolStrip2 = New System.Windows.Forms.ToolStrip()
        Me.btnSave = New System.Windows.Forms.ToolStripButton()
        Me.btnPrev = New System.Windows.Forms.ToolStripButton()
        Me.btnStamp = New System.Windows.Forms.ToolStripButton()
        Me.btnHelp = New System.Windows.Forms.ToolStripButton()
        Me.StatusStrip = New System.Windows.Forms.StatusStrip()
        Me.panel1.SuspendLayout()
        CType(Me.webView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.toolStrip2.SuspendLayout()
        Me.SuspendLayout()
        '
        'panel1
        '
        Me.panel1.Controls.Add(Me.webView)
        Me.panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.panel1.Location = New System.Drawing.Point(0, 54)
        Me.panel1.Name = "panel1"
        Me.panel1.Size = New System.Drawing.Size(844, 523)
        Me.panel1.TabIndex = 7
        '
        'webView
        '
        Me.webView.AllowExternalDrop = True
        Me.webView.BackColor = System.Drawing.Color.White
        Me.webView.CreationProperties = Nothing
        Me.webView.DefaultBackgroundColor = System.Drawing.Color.White
        Me.webView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webView.Location = New System.Drawing.Point(0, 0)
        Me.webView.Name = "webView"
        Me.webView.Size = New System.Drawing.Size(844, 523)
        Me.webView.TabIndex = 2
        Me.webView.ZoomFactor = 1.0R
        AddHandler Me.webView.WebMessageReceived, New EventHandler(Of Microsoft.Web.WebView2.Core.CoreWebView2WebMessageReceivedEventArgs)(AddressOf Me.OnWebMessageReceived)
        '
        'toolStrip2
        '
        Me.toolStrip2.ImageScalingSize = New System.Drawing.Size(32, 32)
        Me.toolStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnSave, Me.btnPrev, Me.btnStamp, Me.btnHelp})
        Me.toolStrip2.Location = New System.Drawing.Point(0, 0)
        Me.toolStrip2.Name = "toolStrip2"
        Me.toolStrip2.Size = New System.Drawing.Size(844, 54)
        Me.toolStrip2.TabIndex = 6
        Me.toolStrip2.Text = "toolStrip2"
        '
        'btnSave
        '
        Me.btnSave.Image = CType(resources.GetObject("btnSave.Image"), System.Drawing.Image)
        Me.btnSave.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(63, 51)
        Me.btnSave.Text = "Signieren"
        Me.btnSave.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        AddHandler Me.btnSave.Click, AddressOf Me.CloseDocumentStart
        '
        'btnPrev
        '
        Me.btnPrev.Image = CType(resources.GetObject("btnPrev.Image"), System.Drawing.Image)
        Me.btnPrev.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnPrev.Name = "btnPrev"
        Me.btnPrev.Size = New System.Drawing.Size(60, 51)
        Me.btnPrev.Text = "Vorschau"
        Me.btnPrev.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.btnPrev.Visible = False
        '
        'btnStamp
        '
        Me.btnStamp.Image = CType(resources.GetObject("btnStamp.Image"), System.Drawing.Image)
        Me.btnStamp.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnStamp.Name = "btnStamp"
        Me.btnStamp.Size = New System.Drawing.Size(69, 51)
        Me.btnStamp.Text = "Abschließen"
        Me.btnStamp.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        AddHandler Me.btnStamp.Click, AddressOf Me.CloseDocumentVorab
        '
        'btnHelp
        '
        Me.btnHelp.Image = CType(resources.GetObject("btnHelp.Image"), System.Drawing.Image)
        Me.btnHelp.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnHelp.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New System.Drawing.Size(52, 51)
        Me.btnHelp.Text = "Hilfe"
        Me.btnHelp.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnHelp.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'StatusStrip
        '
        Me.StatusStrip.Location = New System.Drawing.Point(0, 577)
        Me.StatusStrip.Name = "statusStrip1"
        Me.StatusStrip.Size = New System.Drawing.Size(844, 22)
        Me.StatusStrip.TabIndex = 4
        Me.StatusStrip.Text = "statusStrip1"
        '
        'FormDocumentPDF
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(844, 599)
        Me.Controls.Add(Me.panel1)
        Me.Controls.Add(Me.toolStrip2)
        Me.Controls.Add(Me.StatusStrip)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FormDocumentPDF"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "FormDocumentPDF"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        AddHandler Me.FormClosing, New System.Windows.Forms.FormClosingEventHandler(AddressOf Me.FormDocumentPDF_FormClosing)
        AddHandler Me.Load, New System.EventHandler(AddressOf Me.FormDocumentPDF_Load)
        AddHandler Me.Shown, New System.EventHandler(AddressOf Me.FormDocumentPDF_Shown)
        Me.panel1.ResumeLayout(False)
        CType(Me.webView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.toolStrip2.ResumeLayout(False)
        Me.toolStrip2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private panel1 As System.Windows.Forms.Panel
    Private toolStrip2 As System.Windows.Forms.ToolStrip
    Private btnSave As System.Windows.Forms.ToolStripButton
    Private btnPrev As System.Windows.Forms.ToolStripButton
    Private btnStamp As System.Windows.Forms.ToolStripButton
    Private btnHelp As System.Windows.Forms.ToolStripButton
    Private StatusStrip As System.Windows.Forms.StatusStrip
    Private webView As Microsoft.Web.WebView2.WinForms.WebView2
End Class
End Namespace
