Namespace SignatureServer
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormSign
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
        Me.labelCaption = New System.Windows.Forms.Label()
        Me.inkSecureSignature1 = New MideTro.InkSecureSignature()
        Me.labelSignedBy = New System.Windows.Forms.Label()
        Me.buttonOK = New System.Windows.Forms.Button()
        Me.buttonClear = New System.Windows.Forms.Button()
        Me.buttonCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'labelCaption
        '
        Me.labelCaption.AutoSize = True
        Me.labelCaption.Location = New System.Drawing.Point(12, 9)
        Me.labelCaption.Name = "labelCaption"
        Me.labelCaption.Size = New System.Drawing.Size(190, 16)
        Me.labelCaption.TabIndex = 0
        Me.labelCaption.Text = "Bitte hier unterschreiben:"
        '
        'inkSecureSignature1
        '
        Me.inkSecureSignature1.Location = New System.Drawing.Point(12, 32)
        Me.inkSecureSignature1.Name = "inkSecureSignature1"
        Me.inkSecureSignature1.Size = New System.Drawing.Size(616, 170)
        Me.inkSecureSignature1.TabIndex = 1
        '
        'labelSignedBy
        '
        Me.labelSignedBy.AutoSize = True
        Me.labelSignedBy.Location = New System.Drawing.Point(12, 218)
        Me.labelSignedBy.Name = "labelSignedBy"
        Me.labelSignedBy.Size = New System.Drawing.Size(120, 16)
        Me.labelSignedBy.TabIndex = 2
        Me.labelSignedBy.Text = "Unterzeichnet von:"
        '
        'buttonOK
        '
        Me.buttonOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.buttonOK.Location = New System.Drawing.Point(280, 210)
        Me.buttonOK.Name = "buttonOK"
        Me.buttonOK.Size = New System.Drawing.Size(112, 35)
        Me.buttonOK.TabIndex = 3
        Me.buttonOK.Text = "OK"
        Me.buttonOK.UseVisualStyleBackColor = True
        AddHandler Me.buttonOK.Click, AddressOf Me.buttonOK_Click
        '
        'buttonClear
        '
        Me.buttonClear.Location = New System.Drawing.Point(398, 210)
        Me.buttonClear.Name = "buttonClear"
        Me.buttonClear.Size = New System.Drawing.Size(112, 35)
        Me.buttonClear.TabIndex = 4
        Me.buttonClear.Text = "Löschen"
        Me.buttonClear.UseVisualStyleBackColor = True
        AddHandler Me.buttonClear.Click, AddressOf Me.buttonClear_Click
        '
        'buttonCancel
        '
        Me.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.buttonCancel.Location = New System.Drawing.Point(516, 210)
        Me.buttonCancel.Name = "buttonCancel"
        Me.buttonCancel.Size = New System.Drawing.Size(112, 35)
        Me.buttonCancel.TabIndex = 5
        Me.buttonCancel.Text = "Abbrechen"
        Me.buttonCancel.UseVisualStyleBackColor = True
        '
        'FormSign
        '
        Me.AcceptButton = Me.buttonOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.buttonCancel
        Me.ClientSize = New System.Drawing.Size(640, 257)
        Me.Controls.Add(Me.buttonCancel)
        Me.Controls.Add(Me.buttonClear)
        Me.Controls.Add(Me.buttonOK)
        Me.Controls.Add(Me.labelSignedBy)
        Me.Controls.Add(Me.inkSecureSignature1)
        Me.Controls.Add(Me.labelCaption)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "FormSign"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Unterschrift"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Private labelCaption As System.Windows.Forms.Label
    Friend inkSecureSignature1 As MideTro.InkSecureSignature
    Private labelSignedBy As System.Windows.Forms.Label
    Private buttonOK As System.Windows.Forms.Button
    Private buttonClear As System.Windows.Forms.Button
    Private buttonCancel As System.Windows.Forms.Button
End Class
End Namespace
