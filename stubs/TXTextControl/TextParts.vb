' Stand-in for the word-processor control (namespace TXTextControl): the text parts (main text,
' header/footer, text frame), their selection and collections. A plain model written from the
' callers, not the real product: a part is a string with one format per character, fields as
' ranges of it, and images, frames and tables anchored at text positions.
Imports System.Text

Namespace TXTextControl

    ''' <summary>Format of one character (and, on a paragraph's characters, its list format).</summary>
    Friend Class CharFormat
        Public FontName As String = "Arial"
        Public FontSize As Integer = 10
        Public ForeColor As Color = Color.Black
        Public BackColor As Color = Color.Empty
        Public ListType As ListType = ListType.None
        Public NumberFormat As NumberFormat = NumberFormat.ArabicNumbers
        Public Level As Integer = 1
        Public LeftIndent As Integer = 0
        Public HangingIndent As Integer = 360

        Public Function With_(change As Action(Of CharFormat)) As CharFormat
            Dim c = DirectCast(MemberwiseClone(), CharFormat)
            change(c)
            Return c
        End Function

        Public Function SameAs(o As CharFormat) As Boolean
            Return o.FontName = FontName AndAlso o.FontSize = FontSize AndAlso o.ForeColor = ForeColor AndAlso o.BackColor = BackColor AndAlso
                o.ListType = ListType AndAlso o.NumberFormat = NumberFormat AndAlso o.Level = Level AndAlso o.LeftIndent = LeftIndent AndAlso o.HangingIndent = HangingIndent
        End Function
    End Class

    ''' <summary>Common to every text part: characters, formats, fields, images, frames, tables.</summary>
    Public MustInherit Class TextPart
        Friend Doc As Document
        Friend ReadOnly Chars As New StringBuilder()
        Friend ReadOnly Fmts As New List(Of CharFormat)
        Friend ReadOnly Fields As New List(Of TextField)
        Friend ReadOnly Pics As New List(Of Image)
        Friend ReadOnly Frames As New List(Of TextFrame)
        Friend ReadOnly TableList As New List(Of Table)
        Friend DefaultFormat As New CharFormat
        ''' <summary>Where a frame sits in the part that holds it.</summary>
        Friend AnchorPos As Integer
        Private ReadOnly mSelection As Selection

        Friend Sub New(doc As Document)
            Me.Doc = doc
            mSelection = New Selection(Me)
        End Sub

        Public ReadOnly Property Selection As Selection
            Get
                Return mSelection
            End Get
        End Property

        Public ReadOnly Property ApplicationFields As ApplicationFieldCollection
            Get
                Return New ApplicationFieldCollection(Me)
            End Get
        End Property

        Public ReadOnly Property PageNumberFields As PageNumberFieldCollection
            Get
                Return New PageNumberFieldCollection(Me)
            End Get
        End Property

        Public ReadOnly Property Images As ImageCollection
            Get
                Return New ImageCollection(Me)
            End Get
        End Property

        ''' <summary>Selects the next match from start and returns its position, -1 when there is none.</summary>
        Public Function Find(text As String, start As Integer, options As FindOptions) As Integer
            If text = "" OrElse start < 0 OrElse start > Chars.Length Then Return -1
            Dim cmp = If((options And FindOptions.MatchCase) <> 0, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            Dim pos = Chars.ToString().IndexOf(text, start, cmp)
            If pos >= 0 Then
                mSelection.Start = pos
                mSelection.Length = text.Length
            End If
            Return pos
        End Function

        Friend ReadOnly Property Text As String
            Get
                Return Chars.ToString()
            End Get
        End Property

        ''' <summary>
        ''' Replaces length characters at start by text; fields, images, frames and tables move with the
        ''' text. A change by editing (not by setting the control's Text) raises the control's Changed.
        ''' </summary>
        Friend Sub Edit(start As Integer, length As Integer, text As String, fmt As CharFormat, Optional editing As Boolean = True)
            Dim delta = text.Length - length
            ' What sits inside a deleted range goes with it.
            If length > 0 Then
                Dim gone = Function(p As Integer) p >= start AndAlso p < start + length
                For Each f In Fields.Where(Function(x) x.mStart >= start AndAlso x.mStart + x.mLength <= start + length AndAlso (x.mLength > 0 OrElse x.mStart > start)).ToList()
                    f.mText = f.Text
                    f.Owner = Nothing
                    Fields.Remove(f)
                Next
                For Each i In Pics.Where(Function(x) Not x.Absolute AndAlso gone(x.mPos)).ToList()
                    i.Owner = Nothing
                    Pics.Remove(i)
                Next
                Frames.RemoveAll(Function(f) gone(f.AnchorPos))
                TableList.RemoveAll(Function(t) gone(t.mPos))
            End If
            Chars.Remove(start, length).Insert(start, text)
            Fmts.RemoveRange(start, length)
            Fmts.InsertRange(start, Enumerable.Repeat(fmt, text.Length))
            Dim mapStart = Function(p As Integer) If(p < start, p, If(p >= start + length, p + delta, start + text.Length))
            Dim mapEnd = Function(p As Integer) If(p <= start, p, If(p >= start + length, p + delta, start))
            Dim mapAnchor = Function(p As Integer) If(p <= start, p, If(p >= start + length, p + delta, start))
            For Each f In Fields
                Dim s = mapStart(f.mStart), e = mapEnd(f.mStart + f.mLength)
                f.mStart = s
                f.mLength = Math.Max(0, e - s)
            Next
            For Each im In Pics
                If Not im.Absolute Then im.mPos = mapAnchor(im.mPos)
            Next
            For Each fr In Frames
                fr.AnchorPos = mapAnchor(fr.AnchorPos)
            Next
            For Each t In TableList
                t.mPos = mapAnchor(t.mPos)
            Next
            If Doc IsNot Nothing Then Doc.Changed(editing AndAlso (length > 0 OrElse text <> ""))
        End Sub

        ''' <summary>The format text typed at pos gets.</summary>
        Friend Function FormatAt(pos As Integer, length As Integer) As CharFormat
            If length > 0 AndAlso pos < Fmts.Count Then Return Fmts(pos)
            If pos > 0 AndAlso pos <= Fmts.Count AndAlso Chars(pos - 1) <> vbLf AndAlso Chars(pos - 1) <> ControlChars.FormFeed Then Return Fmts(pos - 1)
            If pos < Fmts.Count Then Return Fmts(pos)
            If pos > 0 AndAlso pos <= Fmts.Count Then Return Fmts(pos - 1)
            Return DefaultFormat
        End Function

        Friend Function ParaStart(pos As Integer) As Integer
            Dim i = Math.Min(pos, Chars.Length) - 1
            While i >= 0 AndAlso Chars(i) <> vbLf AndAlso Chars(i) <> ControlChars.FormFeed
                i -= 1
            End While
            Return i + 1
        End Function

        ''' <summary>End of the paragraph at pos, its separator included.</summary>
        Friend Function ParaEnd(pos As Integer) As Integer
            Dim i = pos
            While i < Chars.Length AndAlso Chars(i) <> vbLf AndAlso Chars(i) <> ControlChars.FormFeed
                i += 1
            End While
            Return Math.Min(i + 1, Chars.Length)
        End Function

        Friend Iterator Function SortedFields() As IEnumerable(Of TextField)
            For Each f In Fields.OrderBy(Function(x) x.mStart).ToList()
                Yield f
            Next
        End Function

        Friend Sub SetFieldText(f As TextField, value As String)
            Dim s = f.mStart
            Fields.Remove(f)
            Edit(s, f.mLength, value, FormatAt(s, f.mLength))
            Fields.Add(f)
            f.mStart = s
            f.mLength = value.Length
        End Sub

        Friend Sub AddField(f As TextField)
            Dim pos = mSelection.Start
            Dim t = f.mText
            Edit(pos, mSelection.Length, t, mSelection.InsertFormat())
            f.Owner = Me
            f.mStart = pos
            f.mLength = t.Length
            Fields.Add(f)
            mSelection.Start = pos + t.Length
        End Sub
    End Class

    Public Class MainText
        Inherits TextPart
        Friend Sub New(doc As Document)
            MyBase.New(doc)
        End Sub
    End Class

    Public Class HeaderFooter
        Inherits TextPart
        Public ReadOnly Property Type As HeaderFooterType

        Friend Sub New(doc As Document, type As HeaderFooterType)
            MyBase.New(doc)
            Me.Type = type
        End Sub

        Public ReadOnly Property TextFrames As TextFrameCollection
            Get
                Return New TextFrameCollection(Me)
            End Get
        End Property

        ''' <summary>Makes the header/footer the part that takes input.</summary>
        Public Sub Activate()
            Doc.Active = Me
            Doc.Changed()
        End Sub
    End Class

    Public Class TextFrame
        Inherits TextPart
        Public Property Size As Size

        Public Sub New(size As Size)
            MyBase.New(Nothing)
            Me.Size = size
        End Sub
    End Class

    ''' <summary>The selected range of a part; Start is 0-based.</summary>
    Public Class Selection
        Private ReadOnly mPart As TextPart
        Private mStart As Integer
        Private mLength As Integer
        ''' <summary>A format chosen with nothing selected: the next typed text gets it.</summary>
        Friend Pending As CharFormat

        Friend Sub New(part As TextPart)
            mPart = part
        End Sub

        Public Property Start As Integer
            Get
                Return Math.Min(mStart, mPart.Chars.Length)
            End Get
            Set(value As Integer)
                mStart = Math.Max(0, Math.Min(value, mPart.Chars.Length))
                mLength = 0
                Pending = Nothing
                If mPart.Doc IsNot Nothing Then mPart.Doc.SelectionMoved(mPart)
            End Set
        End Property

        Public Property Length As Integer
            Get
                Return Math.Max(0, Math.Min(mLength, mPart.Chars.Length - Start))
            End Get
            Set(value As Integer)
                mLength = Math.Max(0, Math.Min(value, mPart.Chars.Length - Start))
                If mPart.Doc IsNot Nothing Then mPart.Doc.Changed()
            End Set
        End Property

        ''' <summary>The selected text; setting it replaces the selection and puts the input position behind it.</summary>
        Public Property Text As String
            Get
                Return mPart.Chars.ToString(Start, Length)
            End Get
            Set(value As String)
                If mPart.Doc IsNot Nothing Then mPart.Doc.Snapshot()
                Dim s = Start
                mPart.Edit(s, Length, If(value, ""), InsertFormat())
                Start = s + If(value, "").Length
            End Set
        End Property

        Friend Function InsertFormat() As CharFormat
            Return If(Pending, mPart.FormatAt(Start, Length))
        End Function

        Private Sub Apply(change As Action(Of CharFormat))
            If Length = 0 Then
                Pending = InsertFormat().With_(change)
            Else
                For i = Start To Start + Length - 1
                    mPart.Fmts(i) = mPart.Fmts(i).With_(change)
                Next
                Pending = Nothing
                If mPart.Doc IsNot Nothing Then mPart.Doc.Changed()
            End If
        End Sub

        ''' <summary>Applies a list change to every paragraph the selection touches.</summary>
        Friend Sub ApplyParagraphs(change As Action(Of CharFormat))
            Dim s = mPart.ParaStart(Start), e = mPart.ParaEnd(Start + Length)
            For i = s To e - 1
                mPart.Fmts(i) = mPart.Fmts(i).With_(change)
            Next
            ' With nothing selected, text typed next gets the list format too.
            Pending = If(Length = 0, InsertFormat().With_(change), Nothing)
            If mPart.Doc IsNot Nothing Then mPart.Doc.Changed()
        End Sub

        Friend Function ParagraphFormat() As CharFormat
            If Pending IsNot Nothing Then Return Pending
            Dim s = mPart.ParaStart(Start)
            Return If(s < mPart.Fmts.Count, mPart.Fmts(s), mPart.FormatAt(Start, 0))
        End Function

        Public Property FontName As String
            Get
                Return InsertFormat().FontName
            End Get
            Set(value As String)
                Apply(Sub(f) f.FontName = value)
            End Set
        End Property

        Public Property FontSize As Integer
            Get
                Return InsertFormat().FontSize
            End Get
            Set(value As Integer)
                Apply(Sub(f) f.FontSize = value)
            End Set
        End Property

        Public Property ForeColor As Color
            Get
                Return InsertFormat().ForeColor
            End Get
            Set(value As Color)
                Apply(Sub(f) f.ForeColor = value)
            End Set
        End Property

        Public Property TextBackColor As Color
            Get
                Dim c = InsertFormat().BackColor
                Return If(c.IsEmpty, Color.White, c)
            End Get
            Set(value As Color)
                Apply(Sub(f) f.BackColor = value)
            End Set
        End Property

        Public ReadOnly Property ListFormat As ListFormat
            Get
                Return New ListFormat(Me)
            End Get
        End Property

        ''' <summary>Saves the selected range as a document of its own.</summary>
        Public Sub Save(ByRef data As Byte(), format As BinaryStreamType)
            Dim d As New Document(Nothing)
            Document.CopyRange(mPart, Start, Length, d.Main, 0)
            data = Formats.SaveBytes(d, format)
        End Sub

        ''' <summary>Inserts a file the user picks in place of the selection.</summary>
        Public Sub Load()
            Using dlg As New OpenFileDialog With {.Filter = "Dokumente (*.tx;*.txt;*.rtf;*.htm;*.html;*.docx)|*.tx;*.txt;*.rtf;*.htm;*.html;*.docx"}
                If dlg.ShowDialog() = DialogResult.OK Then Load(dlg.FileName, Formats.TypeOfFile(dlg.FileName))
            End Using
        End Sub

        ''' <summary>Inserts the file's document in place of the selection.</summary>
        Public Sub Load(fileName As String, format As StreamType)
            Dim d As New Document(Nothing)
            Formats.LoadFile(d, fileName, format)
            Dim s = Start
            Text = ""
            Document.CopyRange(d.Main, 0, d.Main.Chars.Length, mPart, s)
            Start = s + d.Main.Chars.Length
        End Sub
    End Class

    ''' <summary>List format of the paragraphs the selection touches.</summary>
    Public Class ListFormat
        Private ReadOnly mSel As Selection
        Friend Sub New(sel As Selection)
            mSel = sel
        End Sub
        Public Property Type As ListType
            Get
                Return mSel.ParagraphFormat().ListType
            End Get
            Set(value As ListType)
                mSel.ApplyParagraphs(Sub(f) f.ListType = value)
            End Set
        End Property
        Public Property NumberFormat As NumberFormat
            Get
                Return mSel.ParagraphFormat().NumberFormat
            End Get
            Set(value As NumberFormat)
                mSel.ApplyParagraphs(Sub(f) f.NumberFormat = value)
            End Set
        End Property
        Public Property Level As Integer
            Get
                Return mSel.ParagraphFormat().Level
            End Get
            Set(value As Integer)
                mSel.ApplyParagraphs(Sub(f) f.Level = value)
            End Set
        End Property
        ''' <summary>Twips.</summary>
        Public Property LeftIndent As Integer
            Get
                Return mSel.ParagraphFormat().LeftIndent
            End Get
            Set(value As Integer)
                mSel.ApplyParagraphs(Sub(f) f.LeftIndent = value)
            End Set
        End Property
        Public Property HangingIndent As Integer
            Get
                Return mSel.ParagraphFormat().HangingIndent
            End Get
            Set(value As Integer)
                mSel.ApplyParagraphs(Sub(f) f.HangingIndent = value)
            End Set
        End Property
    End Class

    Public Class ApplicationFieldCollection
        Implements IEnumerable
        Private ReadOnly mPart As TextPart
        Friend Sub New(part As TextPart)
            mPart = part
        End Sub
        ''' <summary>Inserts the field with its text at the part's selection.</summary>
        Public Function Add(field As ApplicationField) As Boolean
            If field.Owner IsNot Nothing Then Return False
            mPart.AddField(field)
            Return True
        End Function
        ''' <summary>Takes the field and its text out of the document.</summary>
        Public Function Remove(field As ApplicationField) As Boolean
            Dim p = field.Owner
            If p Is Nothing Then Return False
            field.mText = field.Text
            p.Fields.Remove(field)
            p.Edit(field.mStart, field.mLength, "", p.DefaultFormat)
            field.Owner = Nothing
            Return True
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return mPart.Fields.OfType(Of ApplicationField).Count()
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mPart.SortedFields().OfType(Of ApplicationField).ToList().GetEnumerator()
        End Function
    End Class

    Public Class PageNumberFieldCollection
        Private ReadOnly mPart As TextPart
        Friend Sub New(part As TextPart)
            mPart = part
        End Sub
        Public Function Add(field As PageNumberField) As Boolean
            If field.Owner IsNot Nothing Then Return False
            mPart.AddField(field)
            Return True
        End Function
    End Class

    Public Class TextFrameCollection
        Implements IEnumerable
        Private ReadOnly mPart As TextPart
        Friend Sub New(part As TextPart)
            mPart = part
        End Sub
        ''' <summary>Anchors the frame at the text position (-1: the input position).</summary>
        Public Function Add(frame As TextFrame, alignment As HorizontalAlignment, textPosition As Integer, mode As TextFrameInsertionMode) As Boolean
            ' This stub reads neither alignment nor mode. It only records the anchor position, and
            ' Add returns True in every case. The real control uses the horizontal alignment to
            ' place the frame and the insertion mode to decide how the surrounding text flows
            ' around it.
            frame.Doc = mPart.Doc
            frame.AnchorPos = If(textPosition < 0, mPart.Selection.Start, Math.Min(textPosition, mPart.Chars.Length))
            mPart.Frames.Add(frame)
            If mPart.Doc IsNot Nothing Then mPart.Doc.Changed()
            Return True
        End Function
        ''' <summary>The frame that takes input, or Nothing.</summary>
        Public Function GetItem() As TextFrame
            Return TryCast(mPart.Doc.Active, TextFrame)
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mPart.Frames.ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>Main text, its frames, then header and footer.</summary>
    Public Class TextPartCollection
        Implements IEnumerable
        Private ReadOnly mDoc As Document
        Friend Sub New(doc As Document)
            mDoc = doc
        End Sub
        Public Function GetItem() As Object
            Return mDoc.Active
        End Function
        Public Function GetMainText() As MainText
            Return mDoc.Main
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim l As New List(Of Object) From {mDoc.Main}
            l.AddRange(mDoc.Main.Frames)
            If mDoc.Header IsNot Nothing Then l.Add(mDoc.Header)
            If mDoc.Footer IsNot Nothing Then l.Add(mDoc.Footer)
            Return l.GetEnumerator()
        End Function
    End Class

    ''' <summary>The document has one section with at most one header and one footer.</summary>
    Public Class Section
        Private ReadOnly mDoc As Document
        Friend Sub New(doc As Document)
            mDoc = doc
        End Sub
        Public ReadOnly Property HeadersAndFooters As HeaderFooterCollection
            Get
                Return New HeaderFooterCollection(mDoc)
            End Get
        End Property
        Public ReadOnly Property Format As SectionFormat
            Get
                Return New SectionFormat(mDoc)
            End Get
        End Property
    End Class

    Public Class SectionFormat
        Private ReadOnly mDoc As Document
        Friend Sub New(doc As Document)
            mDoc = doc
        End Sub
        Public Property RestartPageNumbering As Boolean
            Get
                Return mDoc.RestartPageNumbering
            End Get
            Set(value As Boolean)
                mDoc.RestartPageNumbering = value
            End Set
        End Property
    End Class

    Public Class SectionCollection
        Implements IEnumerable
        Private ReadOnly mDoc As Document
        Friend Sub New(doc As Document)
            mDoc = doc
        End Sub
        ''' <summary>
        ''' This stub models exactly one section, so GetItem returns a new wrapper over the whole
        ''' document, and GetEnumerator yields just that one section. The real control's documents
        ''' can hold several sections, and there GetItem returns the section at the current input
        ''' position.
        ''' </summary>
        Public Function GetItem() As Section
            Return New Section(mDoc)
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New List(Of Section) From {New Section(mDoc)}.GetEnumerator()
        End Function
    End Class

    Public Class HeaderFooterCollection
        Implements IEnumerable
        Private ReadOnly mDoc As Document
        Friend Sub New(doc As Document)
            mDoc = doc
        End Sub
        ''' <summary>Makes the header or footer unless it exists.</summary>
        Public Function Add(type As HeaderFooterType) As Boolean
            If GetItem(type) IsNot Nothing Then Return False
            If type = HeaderFooterType.Header Then mDoc.Header = New HeaderFooter(mDoc, type) Else mDoc.Footer = New HeaderFooter(mDoc, type)
            mDoc.Changed()
            Return True
        End Function
        Public Function GetItem(type As HeaderFooterType) As HeaderFooter
            Return If(type = HeaderFooterType.Header, mDoc.Header, mDoc.Footer)
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New HeaderFooter() {mDoc.Header, mDoc.Footer}.Where(Function(h) h IsNot Nothing).ToList().GetEnumerator()
        End Function
    End Class

End Namespace
