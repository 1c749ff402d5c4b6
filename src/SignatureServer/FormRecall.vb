Namespace SignatureServer
''' <summary>
''' Ja/Nein choice for a recall field. Value is "[" &amp; entry 19361 &amp; choice &amp; "]", the form
''' ControlTextView strips and stores.
''' </summary>
Public Class FormRecall

    Public Sub New()
        InitializeComponent()
        comboBoxSelect.SelectedIndex = 0
    End Sub

    Public Property Value() As String
        Get
            Return "[" & ResourceStrings.LookupString(19361) & comboBoxSelect.Text & "]"
        End Get
        Set(ByVal value As String)
            Dim prefix As String = "[" & ResourceStrings.LookupString(19361)
            If value.StartsWith(prefix) AndAlso value.EndsWith("]") Then
                Dim iindex As Integer = comboBoxSelect.Items.IndexOf(value.Substring(prefix.Length, value.Length - prefix.Length - 1))
                If iindex >= 0 Then comboBoxSelect.SelectedIndex = iindex
            End If
        End Set
    End Property

    Public Property Caption() As String
        Get
            Return labelInfo.Text
        End Get
        Set(ByVal value As String)
            labelInfo.Text = value
        End Set
    End Property
End Class
End Namespace
