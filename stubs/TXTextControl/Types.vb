' Stand-in for the word-processor control (namespace TXTextControl): enumerations, event arguments
' and small value types its callers use. A plain model written from the callers, not the real product.
Namespace TXTextControl

    Public Enum EditMode
        Edit
        ReadAndSelect
    End Enum

    Public Enum ViewMode
        Normal
        PageView
        SimpleControl
    End Enum

    Public Enum RulerBarAlignment
        Top
        Left
    End Enum

    Public Enum HeaderFooterType
        Header
        Footer
    End Enum

    Public Enum MeasuringUnit
        Twips
        Centimeter
    End Enum

    Public Enum BinaryStreamType
        InternalUnicodeFormat
        AdobePDF
        WordprocessingML
    End Enum

    Public Enum StringStreamType
        PlainText
        HTMLFormat
        RichTextFormat
    End Enum

    ''' <summary>
    ''' Only the formats its callers use are listed. TX Text Control's own StreamType has more
    ''' members, among them MSWord, and code that names one of those does not build against this
    ''' stub.
    ''' </summary>
    Public Enum StreamType
        InternalUnicodeFormat
        PlainText
        PlainAnsiText
        HTMLFormat
        RichTextFormat
        AdobePDF
        WordprocessingML
    End Enum

    Public Enum ImageSaveMode
        SaveAsData
    End Enum

    Public Enum HorizontalAlignment
        Left
        Center
        Right
    End Enum

    Public Enum VerticalAlignment
        Top
        Center
        Bottom
    End Enum

    <Flags>
    Public Enum ImageInsertionMode
        AsCharacter = 1
        MoveWithText = 2
        AboveTheText = 4
        FixedOnPage = 8
        DisplaceCompleteLines = 16
        AbsoluteKeepRatio = 32
    End Enum

    Public Enum TextFrameInsertionMode
        DisplaceText
    End Enum

    Public Enum TableAddPosition
        Before
        After
    End Enum

    Public Enum ListType
        None
        Numbered
        Bulleted
    End Enum

    Public Enum NumberFormat
        ArabicNumbers
        CapitalLetters
        Letters
        CapitalRomanNumbers
        RomanNumbers
    End Enum

    <Flags>
    Public Enum FindOptions
        None = 0
        MatchCase = 1
        NoMessageBox = 2
    End Enum

    Public Enum ZOrder
        BringToFront
    End Enum

    Public Enum AppendSettings
        NoNewParagraphNoInheritLayout
    End Enum

    <Flags>
    Public Enum DocumentAccessPermissions
        AllowExtractContents = 1
        AllowLowLevelPrinting = 2
    End Enum

    ''' <summary>Page size as the caller gives it (kept, the pages are laid out as A4).</summary>
    Public Class PageSize
        Public Property Width As Single
        Public Property Height As Single
        Public Sub New(width As Single, height As Single)
            Me.Width = width
            Me.Height = height
        End Sub
    End Class

    ''' <summary>Settings for Save; kept but not needed by the plain formats.</summary>
    Public Class SaveSettings
        Public Property ImageExportFilterIndex As Integer
        Public Property DocumentAccessPermissions As DocumentAccessPermissions
        Public Property ImageSaveMode As ImageSaveMode
    End Class

    ''' <summary>
    ''' A place in the main text: the text position (0-based), or page/line/column (page and line
    ''' 1-based, column 0-based). The control fills in the rest when it is read back.
    ''' </summary>
    Public Class InputPosition
        Public ReadOnly Property TextPosition As Integer = -1
        Public ReadOnly Property Page As Integer
        Public ReadOnly Property Line As Integer
        Public ReadOnly Property Column As Integer
        ''' <summary>Position in twips from the top left of the first page.</summary>
        Public ReadOnly Property Location As Point

        Public Sub New(textPosition As Integer)
            Me.TextPosition = textPosition
        End Sub
        Public Sub New(page As Integer, line As Integer, column As Integer)
            Me.Page = page
            Me.Line = line
            Me.Column = column
        End Sub
        Friend Sub New(textPosition As Integer, page As Integer, line As Integer, column As Integer, location As Point)
            Me.TextPosition = textPosition
            Me.Page = page
            Me.Line = line
            Me.Column = column
            Me.Location = location
        End Sub
    End Class

    ''' <summary>A page: its number, first text position and bounds (twips, Y counted over all pages).</summary>
    Public Class Page
        Public ReadOnly Property Number As Integer
        Public ReadOnly Property Start As Integer
        Public ReadOnly Property Bounds As Rectangle
        Friend Sub New(number As Integer, start As Integer, bounds As Rectangle)
            Me.Number = number
            Me.Start = start
            Me.Bounds = bounds
        End Sub
    End Class

    Public Class PageCollection
        Implements IEnumerable
        Private ReadOnly mPages As List(Of Page)
        Friend Sub New(pages As List(Of Page))
            mPages = pages
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return mPages.Count
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mPages.GetEnumerator()
        End Function
    End Class

    Public Class Paragraph
        Public ReadOnly Property Start As Integer
        Public ReadOnly Property Length As Integer
        Friend Sub New(start As Integer, length As Integer)
            Me.Start = start
            Me.Length = length
        End Sub
    End Class

    Public Class TextChar
        Public ReadOnly Property TextPosition As Integer
        Public ReadOnly Property Bounds As Rectangle
        Friend Sub New(pos As Integer, bounds As Rectangle)
            TextPosition = pos
            Me.Bounds = bounds
        End Sub
    End Class

    Public Delegate Sub TextFieldEventHandler(sender As Object, e As TextFieldEventArgs)
    Public Delegate Sub ImageEventHandler(sender As Object, e As ImageEventArgs)

    Public Class TextFieldEventArgs
        Inherits EventArgs
        Public ReadOnly Property TextField As TextField
        Public Sub New(field As TextField)
            TextField = field
        End Sub
    End Class

    Public Class ImageEventArgs
        Inherits EventArgs
        Public ReadOnly Property Image As Image
        Public Sub New(image As Image)
            Me.Image = image
        End Sub
    End Class

    Public Class TextContextMenuEventArgs
        Inherits EventArgs
        Public ReadOnly Property TextContextMenu As ContextMenuStrip
        Public Sub New(menu As ContextMenuStrip)
            TextContextMenu = menu
        End Sub
    End Class

    ''' <summary>Plain bars beside the control: they draw nothing of their own.</summary>
    Public Class ButtonBar
        Inherits Control
    End Class

    Public Class StatusBar
        Inherits Control
    End Class

    Public Class RulerBar
        Inherits Control
        Public Property Alignment As RulerBarAlignment
    End Class

End Namespace
