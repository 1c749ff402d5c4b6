Namespace SignatureServer
Partial Class FormDrawing
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer = Nothing

    Private Sub InitializeComponent()
        Me.pictureBox1 = New System.Windows.Forms.PictureBox()
        Me.bt_Ok = New System.Windows.Forms.Button()
        Me.bt_Cancel = New System.Windows.Forms.Button()
        Me.bt_ZurueckSetzen = New System.Windows.Forms.Button()
        Me.bt_WiederHerstellen = New System.Windows.Forms.Button()
        Me.panelColor = New System.Windows.Forms.Panel()
        Me.Lbl_Breite = New System.Windows.Forms.Label()
        Me.labelInfo = New System.Windows.Forms.Label()
        Me.cb_Brush = New System.Windows.Forms.ComboBox()
        Me.Lbl_Pinsel = New System.Windows.Forms.Label()
        CType(Me.pictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        ' 
        ' pictureBox1
        ' 
        Me.pictureBox1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pictureBox1.Location = New System.Drawing.Point(12, 70)
        Me.pictureBox1.Name = ResourceStrings.LookupString(24492)
        Me.pictureBox1.Size = New System.Drawing.Size(652, 338)
        Me.pictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pictureBox1.TabIndex = 0
        Me.pictureBox1.TabStop = False
        AddHandler Me.pictureBox1.MouseDown, New System.Windows.Forms.MouseEventHandler(AddressOf Me.Pic_Box_MouseDown)
        AddHandler Me.pictureBox1.MouseMove, New System.Windows.Forms.MouseEventHandler(AddressOf Me.Pic_Box_MouseMove)
        AddHandler Me.pictureBox1.MouseUp, New System.Windows.Forms.MouseEventHandler(AddressOf Me.Pic_Box_MouseUp)
        AddHandler Me.pictureBox1.Resize, New System.EventHandler(AddressOf Me.FormDrawing_Resize)
        ' 
        ' bt_Ok
        ' 
        Me.bt_Ok.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bt_Ok.Location = New System.Drawing.Point(480, 414)
        Me.bt_Ok.Name = ResourceStrings.LookupString(22251)
        Me.bt_Ok.Size = New System.Drawing.Size(89, 23)
        Me.bt_Ok.TabIndex = 1
        Me.bt_Ok.Text = ResourceStrings.LookupString(22240)
        Me.bt_Ok.UseVisualStyleBackColor = True
        AddHandler Me.bt_Ok.Click, New System.EventHandler(AddressOf Me.Bt_Ok_Click)
        ' 
        ' bt_Cancel
        ' 
        Me.bt_Cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bt_Cancel.Location = New System.Drawing.Point(575, 414)
        Me.bt_Cancel.Name = ResourceStrings.LookupString(22208)
        Me.bt_Cancel.Size = New System.Drawing.Size(89, 23)
        Me.bt_Cancel.TabIndex = 2
        Me.bt_Cancel.Text = ResourceStrings.LookupString(22229)
        Me.bt_Cancel.UseVisualStyleBackColor = True
        AddHandler Me.bt_Cancel.Click, New System.EventHandler(AddressOf Me.Bt_Cancel_Click)
        ' 
        ' bt_ZurueckSetzen
        ' 
        Me.bt_ZurueckSetzen.Location = New System.Drawing.Point(12, 41)
        Me.bt_ZurueckSetzen.Name = ResourceStrings.LookupString(24480)
        Me.bt_ZurueckSetzen.Size = New System.Drawing.Size(75, 23)
        Me.bt_ZurueckSetzen.TabIndex = 3
        Me.bt_ZurueckSetzen.Text = ResourceStrings.LookupString(21504)
        Me.bt_ZurueckSetzen.UseVisualStyleBackColor = True
        AddHandler Me.bt_ZurueckSetzen.Click, New System.EventHandler(AddressOf Me.bt_ZurueckSetzen_Click)
        ' 
        ' bt_WiederHerstellen
        ' 
        Me.bt_WiederHerstellen.Location = New System.Drawing.Point(93, 41)
        Me.bt_WiederHerstellen.Name = ResourceStrings.LookupString(24499)
        Me.bt_WiederHerstellen.Size = New System.Drawing.Size(75, 23)
        Me.bt_WiederHerstellen.TabIndex = 4
        Me.bt_WiederHerstellen.Text = ResourceStrings.LookupString(24517)
        Me.bt_WiederHerstellen.UseVisualStyleBackColor = True
        AddHandler Me.bt_WiederHerstellen.Click, New System.EventHandler(AddressOf Me.bt_WiederHerstellen_Click)
        ' 
        ' panelColor
        ' 
        Me.panelColor.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.panelColor.Location = New System.Drawing.Point(248, 41)
        Me.panelColor.Name = ResourceStrings.LookupString(24513)
        Me.panelColor.Size = New System.Drawing.Size(25, 23)
        Me.panelColor.TabIndex = 5
        AddHandler Me.panelColor.Click, New System.EventHandler(AddressOf Me.Pb_Color_Click)
        ' 
        ' Lbl_Breite
        ' 
        Me.Lbl_Breite.AutoSize = True
        Me.Lbl_Breite.Location = New System.Drawing.Point(198, 46)
        Me.Lbl_Breite.Name = ResourceStrings.LookupString(24531)
        Me.Lbl_Breite.Size = New System.Drawing.Size(49, 13)
        Me.Lbl_Breite.TabIndex = 6
        Me.Lbl_Breite.Text = ResourceStrings.LookupString(24554)
        ' 
        ' labelInfo
        ' 
        Me.labelInfo.AutoSize = True
        Me.labelInfo.Font = New System.Drawing.Font(ResourceStrings.LookupString(21716), 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.labelInfo.Location = New System.Drawing.Point(12, 9)
        Me.labelInfo.Name = ResourceStrings.LookupString(22260)
        Me.labelInfo.Size = New System.Drawing.Size(185, 16)
        Me.labelInfo.TabIndex = 10
        Me.labelInfo.Text = ResourceStrings.LookupString(24545)
        ' 
        ' cb_Brush
        ' 
        Me.cb_Brush.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cb_Brush.FormattingEnabled = True
        Me.cb_Brush.Items.AddRange(New Object() {ResourceStrings.LookupString(17235), ResourceStrings.LookupString(24321), ResourceStrings.LookupString(24351), ResourceStrings.LookupString(24349), ResourceStrings.LookupString(24347), ResourceStrings.LookupString(24345), ResourceStrings.LookupString(24343), ResourceStrings.LookupString(24341), ResourceStrings.LookupString(24339), ResourceStrings.LookupString(24337), ResourceStrings.LookupString(24364), ResourceStrings.LookupString(24363), ResourceStrings.LookupString(24358), ResourceStrings.LookupString(24357), ResourceStrings.LookupString(24352), ResourceStrings.LookupString(24383), ResourceStrings.LookupString(24378), ResourceStrings.LookupString(24377), ResourceStrings.LookupString(24372), ResourceStrings.LookupString(24371)})
        Me.cb_Brush.Location = New System.Drawing.Point(364, 42)
        Me.cb_Brush.Margin = New System.Windows.Forms.Padding(4)
        Me.cb_Brush.Name = ResourceStrings.LookupString(24398)
        Me.cb_Brush.Size = New System.Drawing.Size(76, 21)
        Me.cb_Brush.TabIndex = 14
        ' 
        ' Lbl_Pinsel
        ' 
        Me.Lbl_Pinsel.AutoSize = True
        Me.Lbl_Pinsel.Location = New System.Drawing.Point(307, 46)
        Me.Lbl_Pinsel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Lbl_Pinsel.Name = ResourceStrings.LookupString(24408)
        Me.Lbl_Pinsel.Size = New System.Drawing.Size(51, 13)
        Me.Lbl_Pinsel.TabIndex = 13
        Me.Lbl_Pinsel.Text = ResourceStrings.LookupString(24403)
        ' 
        ' FormDrawing
        ' 
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0F, 13.0F)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(676, 445)
        Me.Controls.Add(Me.cb_Brush)
        Me.Controls.Add(Me.Lbl_Pinsel)
        Me.Controls.Add(Me.labelInfo)
        Me.Controls.Add(Me.Lbl_Breite)
        Me.Controls.Add(Me.panelColor)
        Me.Controls.Add(Me.bt_WiederHerstellen)
        Me.Controls.Add(Me.bt_ZurueckSetzen)
        Me.Controls.Add(Me.bt_Cancel)
        Me.Controls.Add(Me.bt_Ok)
        Me.Controls.Add(Me.pictureBox1)
        Me.Name = ResourceStrings.LookupString(24422)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = ResourceStrings.LookupString(24442)
        Me.TopMost = True
        CType(Me.pictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Public pictureBox1 As System.Windows.Forms.PictureBox
    Private bt_Ok As System.Windows.Forms.Button
    Private bt_Cancel As System.Windows.Forms.Button
    Private bt_ZurueckSetzen As System.Windows.Forms.Button
    Private bt_WiederHerstellen As System.Windows.Forms.Button
    Private panelColor As System.Windows.Forms.Panel
    Private Lbl_Breite As System.Windows.Forms.Label
    Public labelInfo As System.Windows.Forms.Label
    Private cb_Brush As System.Windows.Forms.ComboBox
    Private Lbl_Pinsel As System.Windows.Forms.Label

End Class
End Namespace
