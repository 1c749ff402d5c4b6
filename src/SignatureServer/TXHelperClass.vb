Namespace SignatureServer

''' <summary>
''' Loads and saves the document of a word-processor control. A file's format follows its
''' extension: .rtf, .htm/.html, .docx, .pdf and .txt; any other name is the internal format (.tx).
''' Each call gives True on success and False when the control cannot load or save it.
''' </summary>
Public Class TXHelperClass

  Private mTextControl As TXTextControl.TextControl

  Public Sub New(ByVal textControl As TXTextControl.TextControl)
    mTextControl = textControl
  End Sub

  Public Function LoadFromMemory(ByVal data() As Byte, ByVal binaryStreamType As TXTextControl.BinaryStreamType) As Boolean
    Try
      mTextControl.Load(data, binaryStreamType)
      Return True
    Catch ex As Exception
      Return False
    End Try
  End Function

  Public Function LoadFromFile(ByVal fileName As String) As Boolean
    Try
      mTextControl.Load(fileName, StreamTypeOf(fileName))
      Return True
    Catch ex As Exception
      Return False
    End Try
  End Function

  Public Function SaveToFile(ByVal fileName As String) As Boolean
    Try
      mTextControl.Save(fileName, StreamTypeOf(fileName))
      Return True
    Catch ex As Exception
      Return False
    End Try
  End Function

  Private Shared Function StreamTypeOf(ByVal fileName As String) As TXTextControl.StreamType
    Select Case System.IO.Path.GetExtension(fileName).ToLower
      Case ".rtf"
        Return TXTextControl.StreamType.RichTextFormat
      Case ".htm", ".html"
        Return TXTextControl.StreamType.HTMLFormat
      Case ".docx"
        Return TXTextControl.StreamType.WordprocessingML
      Case ".pdf"
        Return TXTextControl.StreamType.AdobePDF
      Case ".txt"
        Return TXTextControl.StreamType.PlainText
      Case Else
        Return TXTextControl.StreamType.InternalUnicodeFormat
    End Select
  End Function

End Class

End Namespace
