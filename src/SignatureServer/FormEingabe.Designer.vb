Namespace SignatureServer
Partial Class FormEingabe
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer = Nothing

    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormEingabe))
        Me.Tb_Eingabe = New System.Windows.Forms.RichTextBox()
        Me.Btn_Ok = New System.Windows.Forms.Button()
        Me.Btn_Clear = New System.Windows.Forms.Button()
        Me.labelInfo = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        ' 
        ' Tb_Eingabe
        ' 
        Me.Tb_Eingabe.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Tb_Eingabe.Font = New System.Drawing.Font(ResourceStrings.LookupString(21716), 12.0F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Tb_Eingabe.Location = New System.Drawing.Point(16, 40)
        Me.Tb_Eingabe.Margin = New System.Windows.Forms.Padding(4)
        Me.Tb_Eingabe.Name = ResourceStrings.LookupString(22666)
        Me.Tb_Eingabe.Size = New System.Drawing.Size(657, 233)
        Me.Tb_Eingabe.TabIndex = 0
        Me.Tb_Eingabe.Text = ""
        AddHandler Me.Tb_Eingabe.KeyPress, New System.Windows.Forms.KeyPressEventHandler(AddressOf Me.Tb_Eingabe_KeyPress)
        ' 
        ' Btn_Ok
        ' 
        Me.Btn_Ok.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Btn_Ok.Font = New System.Drawing.Font(ResourceStrings.LookupString(21716), 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Btn_Ok.Location = New System.Drawing.Point(514, 281)
        Me.Btn_Ok.Margin = New System.Windows.Forms.Padding(4)
        Me.Btn_Ok.Name = ResourceStrings.LookupString(22251)
        Me.Btn_Ok.Size = New System.Drawing.Size(159, 47)
        Me.Btn_Ok.TabIndex = 2
        Me.Btn_Ok.Text = ResourceStrings.LookupString(22240)
        Me.Btn_Ok.UseVisualStyleBackColor = True
        AddHandler Me.Btn_Ok.Click, New System.EventHandler(AddressOf Me.Btn_Ok_Click)
        ' 
        ' Btn_Clear
        ' 
        Me.Btn_Clear.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Btn_Clear.Image = CType((resources.GetObject(ResourceStrings.LookupString(22687))), System.Drawing.Image)
        Me.Btn_Clear.Location = New System.Drawing.Point(16, 281)
        Me.Btn_Clear.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.Btn_Clear.Name = ResourceStrings.LookupString(22696)
        Me.Btn_Clear.Size = New System.Drawing.Size(78, 47)
        Me.Btn_Clear.TabIndex = 4
        Me.Btn_Clear.UseVisualStyleBackColor = True
        AddHandler Me.Btn_Clear.Click, New System.EventHandler(AddressOf Me.Btn_Clear_Click)
        ' 
        ' labelInfo
        ' 
        Me.labelInfo.AutoSize = True
        Me.labelInfo.Font = New System.Drawing.Font(ResourceStrings.LookupString(21716), 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.labelInfo.Location = New System.Drawing.Point(13, 9)
        Me.labelInfo.Name = ResourceStrings.LookupString(22260)
        Me.labelInfo.Size = New System.Drawing.Size(310, 16)
        Me.labelInfo.TabIndex = 11
        Me.labelInfo.Text = ResourceStrings.LookupString(22715)
        ' 
        ' FormEingabe
        ' 
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0F, 16.0F)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(686, 341)
        Me.Controls.Add(Me.labelInfo)
        Me.Controls.Add(Me.Btn_Clear)
        Me.Controls.Add(Me.Btn_Ok)
        Me.Controls.Add(Me.Tb_Eingabe)
        Me.Font = New System.Drawing.Font(ResourceStrings.LookupString(21716), 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = ResourceStrings.LookupString(22759)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = ResourceStrings.LookupString(22779)
        Me.TopMost = True
        AddHandler Me.FormClosed, New System.Windows.Forms.FormClosedEventHandler(AddressOf Me.FormEingabe_FormClosed)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Private Tb_Eingabe As System.Windows.Forms.RichTextBox
    Private Btn_Ok As System.Windows.Forms.Button
    Private Btn_Clear As System.Windows.Forms.Button
    Public labelInfo As System.Windows.Forms.Label

End Class
End Namespace
