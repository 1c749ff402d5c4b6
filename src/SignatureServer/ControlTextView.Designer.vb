Namespace SignatureServer

Partial Class ControlTextView

  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing AndAlso components IsNot Nothing Then
      components.Dispose()
    End If
    MyBase.Dispose(disposing)
  End Sub

  Private components As System.ComponentModel.IContainer

  Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container()
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ControlTextView))
    Me.mButtonBar = New TXTextControl.ButtonBar()
    Me.mstatusBar = New TXTextControl.StatusBar()
    Me.mrulerBarHorizontal = New TXTextControl.RulerBar()
    Me.mrulerBarVertical = New TXTextControl.RulerBar()
    Me.mImageList = New System.Windows.Forms.ImageList(Me.components)
    Me.mPnlFirmaSink = New System.Windows.Forms.Panel()
    Me.mNextButton = New System.Windows.Forms.Button()
    Me.mClearButton = New System.Windows.Forms.Button()
    Me.textControl1 = New TXTextControl.TextControl()
    Me.mPnlFirmaSink.SuspendLayout()
    Me.SuspendLayout()
    '
    'mButtonBar
    '
    Me.mButtonBar.BackColor = System.Drawing.SystemColors.Control
    Me.mButtonBar.Dock = System.Windows.Forms.DockStyle.Top
    Me.mButtonBar.Location = New System.Drawing.Point(0, 0)
    Me.mButtonBar.Name = ResourceStrings.LookupString(19303)
    Me.mButtonBar.Size = New System.Drawing.Size(931, 29)
    Me.mButtonBar.TabIndex = 5
    Me.mButtonBar.Text = ResourceStrings.LookupString(19303)
    '
    'mstatusBar
    '
    Me.mstatusBar.BackColor = System.Drawing.SystemColors.Control
    Me.mstatusBar.Dock = System.Windows.Forms.DockStyle.Bottom
    Me.mstatusBar.Font = New System.Drawing.Font(ResourceStrings.LookupString(19322), 9.0!)
    Me.mstatusBar.Location = New System.Drawing.Point(0, 552)
    Me.mstatusBar.Name = ResourceStrings.LookupString(19315)
    Me.mstatusBar.Size = New System.Drawing.Size(931, 22)
    Me.mstatusBar.TabIndex = 6
    '
    'mrulerBarHorizontal
    '
    Me.mrulerBarHorizontal.Dock = System.Windows.Forms.DockStyle.Top
    Me.mrulerBarHorizontal.Location = New System.Drawing.Point(0, 29)
    Me.mrulerBarHorizontal.Name = ResourceStrings.LookupString(21638)
    Me.mrulerBarHorizontal.Size = New System.Drawing.Size(931, 25)
    Me.mrulerBarHorizontal.TabIndex = 9
    Me.mrulerBarHorizontal.Text = ResourceStrings.LookupString(21638)
    '
    'mrulerBarVertical
    '
    Me.mrulerBarVertical.Alignment = TXTextControl.RulerBarAlignment.Left
    Me.mrulerBarVertical.Dock = System.Windows.Forms.DockStyle.Left
    Me.mrulerBarVertical.Location = New System.Drawing.Point(0, 54)
    Me.mrulerBarVertical.Name = ResourceStrings.LookupString(21660)
    Me.mrulerBarVertical.Size = New System.Drawing.Size(25, 498)
    Me.mrulerBarVertical.TabIndex = 10
    Me.mrulerBarVertical.Text = ResourceStrings.LookupString(21660)
    '
    'mImageList
    '
    Me.mImageList.ImageStream = CType(resources.GetObject(ResourceStrings.LookupString(21650)), System.Windows.Forms.ImageListStreamer)
    Me.mImageList.TransparentColor = System.Drawing.Color.Transparent
    Me.mImageList.Images.SetKeyName(0, ResourceStrings.LookupString(21680))
    '
    'mPnlFirmaSink
    '
    Me.mPnlFirmaSink.BackColor = System.Drawing.Color.White
    Me.mPnlFirmaSink.Controls.Add(Me.mNextButton)
    Me.mPnlFirmaSink.Controls.Add(Me.mClearButton)
    Me.mPnlFirmaSink.Dock = System.Windows.Forms.DockStyle.Bottom
    Me.mPnlFirmaSink.Location = New System.Drawing.Point(25, 503)
    Me.mPnlFirmaSink.Name = ResourceStrings.LookupString(21699)
    Me.mPnlFirmaSink.Size = New System.Drawing.Size(906, 49)
    Me.mPnlFirmaSink.TabIndex = 11
    '
    'mNextButton
    '
    Me.mNextButton.Dock = System.Windows.Forms.DockStyle.Fill
    Me.mNextButton.Font = New System.Drawing.Font(ResourceStrings.LookupString(21716), 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.mNextButton.Location = New System.Drawing.Point(454, 0)
    Me.mNextButton.Name = ResourceStrings.LookupString(21729)
    Me.mNextButton.Size = New System.Drawing.Size(452, 49)
    Me.mNextButton.TabIndex = 3
    Me.mNextButton.Text = ResourceStrings.LookupString(21751)
    Me.mNextButton.UseVisualStyleBackColor = True
    AddHandler Me.mNextButton.Click, AddressOf Me.btnWeiter_Click
    '
    'mClearButton
    '
    Me.mClearButton.Dock = System.Windows.Forms.DockStyle.Left
    Me.mClearButton.Font = New System.Drawing.Font(ResourceStrings.LookupString(21716), 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.mClearButton.Location = New System.Drawing.Point(0, 0)
    Me.mClearButton.Name = ResourceStrings.LookupString(21518)
    Me.mClearButton.Size = New System.Drawing.Size(454, 49)
    Me.mClearButton.TabIndex = 2
    Me.mClearButton.Text = ResourceStrings.LookupString(21504)
    Me.mClearButton.UseVisualStyleBackColor = True
    AddHandler Me.mClearButton.Click, AddressOf Me.btnZurück_Click
    '
    'textControl1
    '
    Me.textControl1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.textControl1.EditMode = TXTextControl.EditMode.Edit
    Me.textControl1.Font = New System.Drawing.Font(ResourceStrings.LookupString(17622), 10.0!)
    Me.textControl1.FormattingPrinter = ResourceStrings.LookupString(21528)
    Me.textControl1.Location = New System.Drawing.Point(25, 54)
    Me.textControl1.Name = ResourceStrings.LookupString(21521)
    Me.textControl1.Size = New System.Drawing.Size(906, 449)
    Me.textControl1.TabIndex = 12
    Me.textControl1.Text = ResourceStrings.LookupString(21521)
    Me.textControl1.UserNames = Nothing
    Me.textControl1.ViewMode = TXTextControl.ViewMode.Normal
    AddHandler Me.textControl1.PageChanged, AddressOf Me.ControlTextView_PageChanged
    AddHandler Me.textControl1.Changed, AddressOf Me.ControlTextView_Changed
    AddHandler Me.textControl1.VScroll, AddressOf Me.ControlTextView_VScroll
    AddHandler Me.textControl1.TextFieldClicked, AddressOf Me.textControl1_TextFieldClicked
    AddHandler Me.textControl1.ImageClicked, AddressOf Me.textControl1_ImageClicked
    AddHandler Me.textControl1.DragDrop, AddressOf Me.textControl1_DragDrop
    AddHandler Me.textControl1.DragEnter, AddressOf Me.textControl1_DragEnter
    AddHandler Me.textControl1.DragOver, AddressOf Me.textControl1_DragOver
    AddHandler Me.textControl1.MouseDown, AddressOf Me.textControl1_MouseDown
    AddHandler Me.textControl1.Resize, AddressOf Me.textControl1_Resize
    '
    'ControlTextView
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.Controls.Add(Me.textControl1)
    Me.Controls.Add(Me.mPnlFirmaSink)
    Me.Controls.Add(Me.mrulerBarVertical)
    Me.Controls.Add(Me.mrulerBarHorizontal)
    Me.Controls.Add(Me.mButtonBar)
    Me.Controls.Add(Me.mstatusBar)
    Me.Name = ResourceStrings.LookupString(21538)
    Me.Size = New System.Drawing.Size(931, 574)
    AddHandler Me.Load, AddressOf Me.ControlTextView_Load
    AddHandler Me.Resize, AddressOf Me.splitButtonClear_Resize
    Me.mPnlFirmaSink.ResumeLayout(False)
    Me.ResumeLayout(False)

  End Sub

  Private mButtonBar As TXTextControl.ButtonBar
  Private mstatusBar As TXTextControl.StatusBar
  Private mrulerBarHorizontal As TXTextControl.RulerBar
  Private mrulerBarVertical As TXTextControl.RulerBar
  Private mImageList As System.Windows.Forms.ImageList
  Private mPnlFirmaSink As System.Windows.Forms.Panel
  Private mNextButton As System.Windows.Forms.Button
  Private mClearButton As System.Windows.Forms.Button
  Public textControl1 As TXTextControl.TextControl

End Class

End Namespace
