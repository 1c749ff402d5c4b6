Namespace SignatureServer
''' <summary>
''' Shown by FormDocument.Send and FormDocumentPDF.Send while a package is being sent.
''' </summary>
Public Class FormSendMessage
End Class
End Namespace
