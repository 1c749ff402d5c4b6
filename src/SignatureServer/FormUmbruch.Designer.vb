Namespace SignatureServer
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormUmbruch
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer = Nothing

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SeitenumbruchRadio = New System.Windows.Forms.RadioButton()
        Me.HinweisLabel = New System.Windows.Forms.Label()
        Me.AbbrechenButton = New System.Windows.Forms.Button()
        Me.OkButton = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'HinweisLabel
        '
        Me.HinweisLabel.Location = New System.Drawing.Point(12, 9)
        Me.HinweisLabel.Name = "HinweisLabel"
        Me.HinweisLabel.Size = New System.Drawing.Size(170, 16)
        Me.HinweisLabel.TabIndex = 0
        Me.HinweisLabel.Text = "An der Eingabeposition einfügen:"
        '
        'SeitenumbruchRadio
        '
        Me.SeitenumbruchRadio.Checked = True
        Me.SeitenumbruchRadio.Location = New System.Drawing.Point(15, 32)
        Me.SeitenumbruchRadio.Name = "SeitenumbruchRadio"
        Me.SeitenumbruchRadio.Size = New System.Drawing.Size(150, 20)
        Me.SeitenumbruchRadio.TabIndex = 1
        Me.SeitenumbruchRadio.TabStop = True
        Me.SeitenumbruchRadio.Text = "Seitenumbruch"
        '
        'OkButton
        '
        Me.OkButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.OkButton.Location = New System.Drawing.Point(195, 4)
        Me.OkButton.Name = "OkButton"
        Me.OkButton.Size = New System.Drawing.Size(80, 24)
        Me.OkButton.TabIndex = 2
        Me.OkButton.Text = "OK"
        AddHandler Me.OkButton.Click, AddressOf Me.ButtonOK_Click
        '
        'AbbrechenButton
        '
        Me.AbbrechenButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.AbbrechenButton.Location = New System.Drawing.Point(195, 34)
        Me.AbbrechenButton.Name = "AbbrechenButton"
        Me.AbbrechenButton.Size = New System.Drawing.Size(80, 24)
        Me.AbbrechenButton.TabIndex = 3
        Me.AbbrechenButton.Text = "Abbrechen"
        '
        'FormUmbruch
        '
        Me.AcceptButton = Me.OkButton
        Me.CancelButton = Me.AbbrechenButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(284, 66)
        Me.Controls.Add(Me.HinweisLabel)
        Me.Controls.Add(Me.SeitenumbruchRadio)
        Me.Controls.Add(Me.OkButton)
        Me.Controls.Add(Me.AbbrechenButton)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormUmbruch"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Manueller Umbruch"
        Me.ResumeLayout(False)

    End Sub
    Friend SeitenumbruchRadio As System.Windows.Forms.RadioButton
    Friend HinweisLabel As System.Windows.Forms.Label
    Friend AbbrechenButton As System.Windows.Forms.Button
    Friend OkButton As System.Windows.Forms.Button
End Class
End Namespace
