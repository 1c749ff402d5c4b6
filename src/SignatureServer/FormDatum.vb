Namespace SignatureServer
''' <summary>
''' Date input for a date field of the document; OK and Abbrechen set the DialogResult.
''' </summary>
Public Class FormDatum

    Public Property Datum() As Date
        Get
            Return dateTimePicker1.Value.Date
        End Get
        Set(ByVal value As Date)
            dateTimePicker1.Value = value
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
