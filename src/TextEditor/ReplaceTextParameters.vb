Namespace TextEditor
''' <summary>
''' One replacement for TXReplaceContainer.ReplaceText. The defaults mean a visible text
''' replacement of every occurrence in all sections.
''' </summary>
Public Class ReplaceTextParameters
    Public findText As String = ""
    Public newText As String = ""
    Public FileName As String = ""
    Public Type As ReplaceTextType = ReplaceTextType.Text
    Public SectionType As ReplaceSectionType = ReplaceSectionType.SectionAll
    Public replaceFieldType As ReplaceFieldType = ReplaceFieldType.Unterschrift
    Public duplikatPosition As DuplikatPosition = DuplikatPosition.DuplikatWatermark
    ' -1 inserts an image at 100 percent.
    Public ScaleWidth As Integer = -1
    Public ScaleHeight As Integer = -1
    Public Bitmap As System.Drawing.Bitmap = Nothing
    ' 0 replaces every occurrence.
    Public ReplaceCount As Integer = 0
    Public Visible As Boolean = True
End Class

Public Enum ReplaceTextType
    Text
    ImageFromFile
    Bitmap
    Duplex
    File
    Duplikat
    PageNumber
    Signature
End Enum

Public Enum ReplaceSectionType
    SectionAll
    SectionMainText
    SectionTextFrame
    SectionHeaderFooter
End Enum

Public Enum ReplaceFieldType
    Unterschrift
    Bemerkung
End Enum

Public Enum DuplikatPosition
    DuplikatWatermark
    DuplikatText
End Enum

''' <summary>
''' The optional printer of TXReplaceContainer; only Enabled is used.
''' </summary>
Public Structure OptionalPrinterVariable
    Public Enabled As Boolean
End Structure

''' <summary>
''' Type of TXReplaceContainer.replaceProgress, which nothing reports to.
''' </summary>
Public Class ReplaceProgress
End Class
End Namespace
