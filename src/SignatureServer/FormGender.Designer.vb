Namespace SignatureServer
Partial Class FormGender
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormGender))
        Me.comboBoxSelect = New System.Windows.Forms.ComboBox()
        Me.buttonOK = New System.Windows.Forms.Button()
        Me.buttonCancel = New System.Windows.Forms.Button()
        Me.btnRefreshPic = New System.Windows.Forms.Button()
        Me.labelInfo = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'comboBoxSelect
        '
        Me.comboBoxSelect.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.comboBoxSelect.FormattingEnabled = True
        Me.comboBoxSelect.Items.AddRange(New Object() {"<Bitte auswählen>", "Frau", "Herr", "Auto", "U-Bahn - U1", "U-Bahn - U2", "U-Bahn - U3", "U-Bahn - U4", "U-Bahn - U5", "U-Bahn - U6", "Dampflok", "Straßenbahn"})
        Me.comboBoxSelect.Location = New System.Drawing.Point(15, 27)
        Me.comboBoxSelect.Margin = New System.Windows.Forms.Padding(4)
        Me.comboBoxSelect.Name = "comboBoxSelect"
        Me.comboBoxSelect.Size = New System.Drawing.Size(276, 24)
        Me.comboBoxSelect.TabIndex = 2
        AddHandler Me.comboBoxSelect.KeyPress, AddressOf Me.comboBoxSelect_KeyPress
        '
        'buttonOK
        '
        Me.buttonOK.Location = New System.Drawing.Point(71, 83)
        Me.buttonOK.Margin = New System.Windows.Forms.Padding(4)
        Me.buttonOK.Name = "buttonOK"
        Me.buttonOK.Size = New System.Drawing.Size(104, 28)
        Me.buttonOK.TabIndex = 5
        Me.buttonOK.Text = "OK"
        Me.buttonOK.UseVisualStyleBackColor = True
        AddHandler Me.buttonOK.Click, AddressOf Me.buttonOK_Click
        '
        'buttonCancel
        '
        Me.buttonCancel.Location = New System.Drawing.Point(187, 83)
        Me.buttonCancel.Margin = New System.Windows.Forms.Padding(4)
        Me.buttonCancel.Name = "buttonCancel"
        Me.buttonCancel.Size = New System.Drawing.Size(104, 28)
        Me.buttonCancel.TabIndex = 6
        Me.buttonCancel.Text = "Abbrechen"
        Me.buttonCancel.UseVisualStyleBackColor = True
        AddHandler Me.buttonCancel.Click, AddressOf Me.buttonCancel_Click
        '
        'btnRefreshPic
        '
        Me.btnRefreshPic.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnRefreshPic.Image = CType(resources.GetObject("btnRefreshPic.Image"), System.Drawing.Image)
        Me.btnRefreshPic.Location = New System.Drawing.Point(15, 68)
        Me.btnRefreshPic.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btnRefreshPic.Name = "btnRefreshPic"
        Me.btnRefreshPic.Size = New System.Drawing.Size(51, 43)
        Me.btnRefreshPic.TabIndex = 8
        Me.btnRefreshPic.UseVisualStyleBackColor = True
        AddHandler Me.btnRefreshPic.Click, AddressOf Me.btn_RefreshPic_Click
        '
        'labelInfo
        '
        Me.labelInfo.AutoSize = True
        Me.labelInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.labelInfo.Location = New System.Drawing.Point(12, 7)
        Me.labelInfo.Name = "labelInfo"
        Me.labelInfo.Size = New System.Drawing.Size(167, 16)
        Me.labelInfo.TabIndex = 12
        Me.labelInfo.Text = "Anrede/Verkehrsmittel:"
        '
        'FormGender
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(308, 126)
        Me.Controls.Add(Me.labelInfo)
        Me.Controls.Add(Me.btnRefreshPic)
        Me.Controls.Add(Me.buttonCancel)
        Me.Controls.Add(Me.buttonOK)
        Me.Controls.Add(Me.comboBoxSelect)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MinimizeBox = False
        Me.Name = "FormGender"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Anrede"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Private comboBoxSelect As System.Windows.Forms.ComboBox
    Private buttonOK As System.Windows.Forms.Button
    Private buttonCancel As System.Windows.Forms.Button
    Private btnRefreshPic As System.Windows.Forms.Button
    Public labelInfo As System.Windows.Forms.Label
End Class
End Namespace
