Namespace SignatureServer
Partial Class FormPassword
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormPassword))
        Me.textBoxPassword = New System.Windows.Forms.TextBox()
        Me.label1 = New System.Windows.Forms.Label()
        Me.buttonOK = New System.Windows.Forms.Button()
        Me.buttonCancel = New System.Windows.Forms.Button()
        Me.btnRefreshPic = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'textBoxPassword
        '
        Me.textBoxPassword.Location = New System.Drawing.Point(16, 44)
        Me.textBoxPassword.Margin = New System.Windows.Forms.Padding(4)
        Me.textBoxPassword.Name = "textBoxPassword"
        Me.textBoxPassword.Size = New System.Drawing.Size(363, 22)
        Me.textBoxPassword.TabIndex = 0
        AddHandler Me.textBoxPassword.KeyPress, AddressOf Me.textBoxPassword_KeyPress
        '
        'label1
        '
        Me.label1.AutoSize = True
        Me.label1.Location = New System.Drawing.Point(16, 25)
        Me.label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.label1.Name = "label1"
        Me.label1.Size = New System.Drawing.Size(341, 16)
        Me.label1.TabIndex = 1
        Me.label1.Text = "Bitte Passworteingabe um das Dokument zu signieren:"
        '
        'buttonOK
        '
        Me.buttonOK.Location = New System.Drawing.Point(149, 80)
        Me.buttonOK.Name = "buttonOK"
        Me.buttonOK.Size = New System.Drawing.Size(112, 35)
        Me.buttonOK.TabIndex = 2
        Me.buttonOK.Text = "OK"
        Me.buttonOK.UseVisualStyleBackColor = True
        AddHandler Me.buttonOK.Click, AddressOf Me.buttonOK_Click
        '
        'buttonCancel
        '
        Me.buttonCancel.Location = New System.Drawing.Point(267, 80)
        Me.buttonCancel.Name = "buttonCancel"
        Me.buttonCancel.Size = New System.Drawing.Size(112, 35)
        Me.buttonCancel.TabIndex = 3
        Me.buttonCancel.Text = "Abbrechen"
        Me.buttonCancel.UseVisualStyleBackColor = True
        AddHandler Me.buttonCancel.Click, AddressOf Me.buttonCancel_Click
        '
        'btnRefreshPic
        '
        Me.btnRefreshPic.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnRefreshPic.Image = CType(resources.GetObject("btnRefreshPic.Image"), System.Drawing.Image)
        Me.btnRefreshPic.Location = New System.Drawing.Point(13, 80)
        Me.btnRefreshPic.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btnRefreshPic.Name = "btnRefreshPic"
        Me.btnRefreshPic.Size = New System.Drawing.Size(47, 35)
        Me.btnRefreshPic.TabIndex = 4
        Me.btnRefreshPic.UseVisualStyleBackColor = True
        AddHandler Me.btnRefreshPic.Click, AddressOf Me.btn_RefreshPic_Click
        '
        'FormPassword
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(401, 127)
        Me.Controls.Add(Me.btnRefreshPic)
        Me.Controls.Add(Me.buttonCancel)
        Me.Controls.Add(Me.buttonOK)
        Me.Controls.Add(Me.label1)
        Me.Controls.Add(Me.textBoxPassword)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "FormPassword"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Passworteingabe"
        Me.TopMost = True
        AddHandler Me.FormClosed, AddressOf Me.FormPassword_FormClosed
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Private textBoxPassword As System.Windows.Forms.TextBox
    Private label1 As System.Windows.Forms.Label
    Private buttonOK As System.Windows.Forms.Button
    Private buttonCancel As System.Windows.Forms.Button
    Private btnRefreshPic As System.Windows.Forms.Button
End Class
End Namespace
