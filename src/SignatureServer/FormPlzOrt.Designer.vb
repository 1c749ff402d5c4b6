Namespace SignatureServer
Partial Class FormPlzOrt
    Inherits System.Windows.Forms.Form

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer = Nothing

    'Form überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormPlzOrt))
        Me.labelInfo = New System.Windows.Forms.Label()
        Me.txtBoxPlz = New System.Windows.Forms.TextBox()
        Me.textBoxOrt = New System.Windows.Forms.TextBox()
        Me.label1 = New System.Windows.Forms.Label()
        Me.label2 = New System.Windows.Forms.Label()
        Me.btnRefreshPic = New System.Windows.Forms.Button()
        Me.buttonCancel = New System.Windows.Forms.Button()
        Me.buttonOK = New System.Windows.Forms.Button()
        Me.btn_RefreshPic = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'labelInfo
        '
        Me.labelInfo.AutoSize = True
        Me.labelInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.labelInfo.Location = New System.Drawing.Point(18, 14)
        Me.labelInfo.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.labelInfo.Name = "labelInfo"
        Me.labelInfo.Size = New System.Drawing.Size(285, 16)
        Me.labelInfo.TabIndex = 15
        Me.labelInfo.Text = "Bitte geben Sie Ihren Wohnort bekannt:"
        '
        'txtBoxPlz
        '
        Me.txtBoxPlz.Location = New System.Drawing.Point(21, 66)
        Me.txtBoxPlz.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.txtBoxPlz.Name = "txtBoxPlz"
        Me.txtBoxPlz.Size = New System.Drawing.Size(151, 26)
        Me.txtBoxPlz.TabIndex = 16
        AddHandler Me.txtBoxPlz.KeyPress, AddressOf Me.txtBoxPlz_KeyPress
        '
        'textBoxOrt
        '
        Me.textBoxOrt.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.textBoxOrt.Location = New System.Drawing.Point(180, 66)
        Me.textBoxOrt.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.textBoxOrt.Name = "textBoxOrt"
        Me.textBoxOrt.Size = New System.Drawing.Size(383, 26)
        Me.textBoxOrt.TabIndex = 17
        AddHandler Me.textBoxOrt.KeyPress, AddressOf Me.textBoxOrt_KeyPress
        '
        'label1
        '
        Me.label1.AutoSize = True
        Me.label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.label1.Location = New System.Drawing.Point(177, 45)
        Me.label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.label1.Name = "label1"
        Me.label1.Size = New System.Drawing.Size(28, 16)
        Me.label1.TabIndex = 20
        Me.label1.Text = "Ort"
        '
        'label2
        '
        Me.label2.AutoSize = True
        Me.label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.label2.Location = New System.Drawing.Point(18, 45)
        Me.label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.label2.Name = "label2"
        Me.label2.Size = New System.Drawing.Size(88, 16)
        Me.label2.TabIndex = 21
        Me.label2.Text = "Postleitzahl"
        '
        'btnRefreshPic
        '
        Me.btnRefreshPic.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnRefreshPic.Image = CType(resources.GetObject("btnRefreshPic.Image"), System.Drawing.Image)
        Me.btnRefreshPic.Location = New System.Drawing.Point(-552, 73)
        Me.btnRefreshPic.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.btnRefreshPic.Name = "btnRefreshPic"
        Me.btnRefreshPic.Size = New System.Drawing.Size(117, 91)
        Me.btnRefreshPic.TabIndex = 24
        Me.btnRefreshPic.UseVisualStyleBackColor = True
        '
        'buttonCancel
        '
        Me.buttonCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.buttonCancel.Location = New System.Drawing.Point(448, 132)
        Me.buttonCancel.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.buttonCancel.Name = "buttonCancel"
        Me.buttonCancel.Size = New System.Drawing.Size(115, 37)
        Me.buttonCancel.TabIndex = 23
        Me.buttonCancel.Text = "Abbrechen"
        Me.buttonCancel.UseVisualStyleBackColor = True
        AddHandler Me.buttonCancel.Click, AddressOf Me.buttonCancel_Click
        '
        'buttonOK
        '
        Me.buttonOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.buttonOK.Location = New System.Drawing.Point(312, 132)
        Me.buttonOK.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.buttonOK.Name = "buttonOK"
        Me.buttonOK.Size = New System.Drawing.Size(124, 37)
        Me.buttonOK.TabIndex = 22
        Me.buttonOK.Text = "OK"
        Me.buttonOK.UseVisualStyleBackColor = True
        AddHandler Me.buttonOK.Click, AddressOf Me.buttonOK_Click
        '
        'btn_RefreshPic
        '
        Me.btn_RefreshPic.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btn_RefreshPic.Image = CType(resources.GetObject("btn_RefreshPic.Image"), System.Drawing.Image)
        Me.btn_RefreshPic.Location = New System.Drawing.Point(22, 110)
        Me.btn_RefreshPic.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btn_RefreshPic.Name = "btn_RefreshPic"
        Me.btn_RefreshPic.Size = New System.Drawing.Size(78, 59)
        Me.btn_RefreshPic.TabIndex = 25
        Me.btn_RefreshPic.UseVisualStyleBackColor = True
        AddHandler Me.btn_RefreshPic.Click, AddressOf Me.btn_RefreshPic_Click
        '
        'FormPlzOrt
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(578, 186)
        Me.Controls.Add(Me.btn_RefreshPic)
        Me.Controls.Add(Me.btnRefreshPic)
        Me.Controls.Add(Me.buttonCancel)
        Me.Controls.Add(Me.buttonOK)
        Me.Controls.Add(Me.label2)
        Me.Controls.Add(Me.label1)
        Me.Controls.Add(Me.textBoxOrt)
        Me.Controls.Add(Me.txtBoxPlz)
        Me.Controls.Add(Me.labelInfo)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.Name = "FormPlzOrt"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Wohnort"
        AddHandler Me.FormClosed, AddressOf Me.FormPlzOrt_FormClosed
        AddHandler Me.Click, AddressOf Me.FormPlzOrt_Click
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Public labelInfo As System.Windows.Forms.Label
    Private txtBoxPlz As System.Windows.Forms.TextBox
    Private textBoxOrt As System.Windows.Forms.TextBox
    Public label1 As System.Windows.Forms.Label
    Public label2 As System.Windows.Forms.Label
    Private btnRefreshPic As System.Windows.Forms.Button
    Private buttonCancel As System.Windows.Forms.Button
    Private buttonOK As System.Windows.Forms.Button
    Private btn_RefreshPic As System.Windows.Forms.Button
End Class
End Namespace
