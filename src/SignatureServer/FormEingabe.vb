' Shows a text entry dialog that returns its text through EingabeText and closes with OK on the
' button or the Enter key. It drives a PathHelper.FormState: ReadKeyboard on construction,
' ShowKeyboard on the Btn_Clear button and CloseKeyboard once the form has closed.
Namespace SignatureServer
Public Class FormEingabe
    Private state As New PathHelper.FormState

    Public Sub New()
        ' Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem Aufruf InitializeComponent() hinzu.
        state.ReadKeyboard()

        ' The form is not shown yet here, so the Activated handler brings it to the front and
        ' focuses the text box again each time it is activated.
        Tb_Eingabe.Focus()

        AddHandler Me.Activated, AddressOf FormEingabe_Activated

    End Sub

    Private Sub FormEingabe_Activated(ByVal sender As System.Object, ByVal e As EventArgs)
        Me.BringToFront()
        Me.Focus()

        Tb_Eingabe.Focus()
    End Sub

    Public Property EingabeText() As String
        Get
            Return Tb_Eingabe.Text
        End Get
        Set(ByVal value As String)
            Tb_Eingabe.Text = value
        End Set
    End Property

    ''' <summary>
    ''' Limits input by mapping onto the text box MaxLength.
    ''' </summary>
    Public Property TextLength() As Integer
        Get
            Return Tb_Eingabe.MaxLength
        End Get
        Set(ByVal value As Integer)
            Tb_Eingabe.MaxLength = value
        End Set
    End Property

    Private Sub Btn_Ok_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub FormEingabe_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs)
        state.CloseKeyboard()
    End Sub

    Private Sub Btn_Clear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        state.ShowKeyboard()
        Tb_Eingabe.Focus()
    End Sub

    Private Sub Tb_Eingabe_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        ' Enter is marked handled so the text box does not take it, and it then acts as the OK
        ' button.
        If e.KeyChar = ChrW(13) Then
            e.Handled = True
            Btn_Ok_Click(sender, Nothing)
        End If
    End Sub

#Region "Eigenschaften"
    Public Property Caption() As String
        Get
            Return labelInfo.Text
        End Get
        Set(ByVal value As String)
            labelInfo.Text = value
        End Set
    End Property

#End Region

End Class
End Namespace
