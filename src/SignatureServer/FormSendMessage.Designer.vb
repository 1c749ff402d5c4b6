Namespace SignatureServer
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormSendMessage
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
        Me.labelInfo = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'labelInfo
        '
        Me.labelInfo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.labelInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.labelInfo.Name = "labelInfo"
        Me.labelInfo.TabIndex = 0
        Me.labelInfo.Text = "Das Dokument wird übertragen, bitte warten ..."
        Me.labelInfo.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'FormSendMessage
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(400, 90)
        Me.ControlBox = False
        Me.Controls.Add(Me.labelInfo)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "FormSendMessage"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Übertragung"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub

    Private labelInfo As System.Windows.Forms.Label
End Class
End Namespace
