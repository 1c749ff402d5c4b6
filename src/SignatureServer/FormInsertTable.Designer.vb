Namespace SignatureServer
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormInsertTable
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
        Me.BottomNumeric = New System.Windows.Forms.NumericUpDown()
        Me.TopNumeric = New System.Windows.Forms.NumericUpDown()
        Me.BottomLabel = New System.Windows.Forms.Label()
        Me.TopLabel = New System.Windows.Forms.Label()
        Me.CancelButton = New System.Windows.Forms.Button()
        Me.OkButton = New System.Windows.Forms.Button()
        CType(Me.BottomNumeric, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TopNumeric, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'NumericUpDownBreite
        '
        Me.BottomNumeric.Location = New System.Drawing.Point(75, 36)
        Me.BottomNumeric.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.BottomNumeric.Name = "NumericUpDownBreite"
        Me.BottomNumeric.Size = New System.Drawing.Size(64, 20)
        Me.BottomNumeric.TabIndex = 9
        Me.BottomNumeric.Value = New Decimal(New Integer() {5, 0, 0, 0})
        '
        'NumericUpDownZeilen
        '
        Me.TopNumeric.Location = New System.Drawing.Point(75, 12)
        Me.TopNumeric.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.TopNumeric.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.TopNumeric.Name = "NumericUpDownZeilen"
        Me.TopNumeric.Size = New System.Drawing.Size(64, 20)
        Me.TopNumeric.TabIndex = 8
        Me.TopNumeric.Value = New Decimal(New Integer() {2, 0, 0, 0})
        '
        'Breite
        '
        Me.BottomLabel.Location = New System.Drawing.Point(19, 36)
        Me.BottomLabel.Name = "Breite"
        Me.BottomLabel.Size = New System.Drawing.Size(56, 16)
        Me.BottomLabel.TabIndex = 6
        Me.BottomLabel.Text = "Columns:"
        '
        'Zeilen
        '
        Me.TopLabel.Location = New System.Drawing.Point(19, 12)
        Me.TopLabel.Name = "Zeilen"
        Me.TopLabel.Size = New System.Drawing.Size(56, 16)
        Me.TopLabel.TabIndex = 5
        Me.TopLabel.Text = "Rows:"
        '
        'ButtonAbbruch
        '
        Me.CancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelButton.Location = New System.Drawing.Point(195, 36)
        Me.CancelButton.Name = "ButtonAbbruch"
        Me.CancelButton.Size = New System.Drawing.Size(80, 24)
        Me.CancelButton.TabIndex = 7
        Me.CancelButton.Text = "Cancel"
        '
        'ButtonOK
        '
        Me.OkButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.OkButton.Location = New System.Drawing.Point(195, 4)
        Me.OkButton.Name = "ButtonOK"
        Me.OkButton.Size = New System.Drawing.Size(80, 24)
        Me.OkButton.TabIndex = 4
        Me.OkButton.Text = "OK"
        AddHandler Me.OkButton.Click, AddressOf Me.ButtonOK_Click
        '
        'FormInsert
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(284, 71)
        Me.Controls.Add(Me.BottomNumeric)
        Me.Controls.Add(Me.TopNumeric)
        Me.Controls.Add(Me.BottomLabel)
        Me.Controls.Add(Me.TopLabel)
        Me.Controls.Add(Me.CancelButton)
        Me.Controls.Add(Me.OkButton)
        Me.Name = "FormInsert"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Insert"
        CType(Me.BottomNumeric, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TopNumeric, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend BottomNumeric As System.Windows.Forms.NumericUpDown
    Friend TopNumeric As System.Windows.Forms.NumericUpDown
    Friend BottomLabel As System.Windows.Forms.Label
    Friend TopLabel As System.Windows.Forms.Label
    Friend CancelButton As System.Windows.Forms.Button
    Friend OkButton As System.Windows.Forms.Button
End Class
End Namespace
