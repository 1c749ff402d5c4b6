' Stand-in for the word-processor control (namespaces TXTextControl and
' TXTextControl.DocumentServer.Fields): fields, images and tables of the plain model. Written from
' the callers, not the real product.
Namespace TXTextControl

    ''' <summary>A range of a part's text. Start is 1-based (the first character is 1).</summary>
    Public Class TextField
        Friend Owner As TextPart
        Friend mStart As Integer
        Friend mLength As Integer
        Friend mText As String = ""

        Public Property Name As String = ""
        Public Property ID As Integer
        Public Property Editable As Boolean = True
        Public Property Deleteable As Boolean = True
        Public Property DoubledInputPosition As Boolean
        Public Property ShowActivated As Boolean

        Public Property Text As String
            Get
                Return If(Owner Is Nothing, mText, Owner.Chars.ToString(mStart, mLength))
            End Get
            Set(value As String)
                If Owner Is Nothing Then mText = If(value, "") Else Owner.SetFieldText(Me, If(value, ""))
            End Set
        End Property

        Public ReadOnly Property Start As Integer
            Get
                Return mStart + 1
            End Get
        End Property

        Public ReadOnly Property Length As Integer
            Get
                Return mLength
            End Get
        End Property

        Friend Function CopyOf() As TextField
            Dim c = DirectCast(MemberwiseClone(), TextField)
            c.Owner = Nothing
            Return c
        End Function

        ''' <summary>Where the field is drawn, in twips on its page.</summary>
        Public ReadOnly Property Bounds As Rectangle
            Get
                If Owner Is Nothing OrElse Owner.Doc Is Nothing Then Return Rectangle.Empty
                Dim b = Owner.Doc.GetLayout().Boxes.FirstOrDefault(Function(x) x.Field Is Me)
                Return If(b Is Nothing, Rectangle.Empty, b.R)
            End Get
        End Property
    End Class

    ''' <summary>A form field; TypeName tells a text field from a checkbox.</summary>
    Public Class ApplicationField
        Inherits TextField
        Public ReadOnly Property TypeName As String
        Friend HelpText As String = ""
        Friend StatusText As String = ""
        Friend Checked As Boolean
        Friend Enabled As Boolean = True

        Friend Sub New(typeName As String)
            Me.TypeName = typeName
        End Sub
    End Class

    ''' <summary>Shows the page number (or the number of pages) of the page it is drawn on.</summary>
    Public Class PageNumberField
        Inherits TextField
        Public Property StartNumber As Integer
        Public Property NumberFormat As NumberFormat
        Public Property ShowNumberOfPages As Boolean

        Public Sub New(startNumber As Integer, numberFormat As NumberFormat)
            Me.StartNumber = startNumber
            Me.NumberFormat = numberFormat
            mText = "1"
        End Sub
    End Class

    ''' <summary>
    ''' An image: in the text at TextPosition (0-based), or, when added at a location, fixed on a page
    ''' at Location (twips from the page's top left).
    ''' </summary>
    Public Class Image
        Friend Bmp As Drawing.Image
        Friend Owner As TextPart
        Friend mPos As Integer
        Friend Absolute As Boolean
        Friend AbsPage As Integer = 1
        Friend mLocation As Point
        Private mFileName As String = ""

        Public Sub New()
        End Sub

        ' The control keeps its own copy: callers dispose their bitmap after adding it.
        Public Sub New(image As Drawing.Image)
            Bmp = New Bitmap(image)
        End Sub

        ''' <summary>Setting it loads the picture from the file.</summary>
        Public Property FileName As String
            Get
                Return mFileName
            End Get
            Set(value As String)
                mFileName = value
                Bmp = New Bitmap(Drawing.Image.FromFile(value))
            End Set
        End Property

        Public Property Name As String = ""
        Public Property ID As Integer
        Public Property SaveMode As ImageSaveMode
        Public Property HorizontalScaling As Integer = 100
        Public Property VerticalScaling As Integer = 100
        Public Property Alignment As HorizontalAlignment
        Public Property Sizeable As Boolean = True
        Public Property Moveable As Boolean = True
        Public Property InsertionMode As ImageInsertionMode = ImageInsertionMode.AsCharacter
        Public Property TextDistances As Integer() = {0, 0, 0, 0}

        Public ReadOnly Property TextPosition As Integer
            Get
                Return mPos
            End Get
        End Property

        Public ReadOnly Property Location As Point
            Get
                If Absolute OrElse Owner Is Nothing OrElse Owner.Doc Is Nothing Then Return mLocation
                Dim b = Owner.Doc.GetLayout().Boxes.FirstOrDefault(Function(x) x.Img Is Me)
                Return If(b Is Nothing, Point.Empty, b.R.Location)
            End Get
        End Property

        Friend Function CopyOf() As Image
            Dim c = DirectCast(MemberwiseClone(), Image)
            c.Owner = Nothing
            Return c
        End Function

        ''' <summary>Size in twips (a picture pixel is 15 twips) after scaling.</summary>
        Friend ReadOnly Property SizeTwips As Size
            Get
                If Bmp Is Nothing Then Return New Size(300, 300)
                Return New Size(Math.Max(15, Bmp.Width * 15 * HorizontalScaling \ 100), Math.Max(15, Bmp.Height * 15 * VerticalScaling \ 100))
            End Get
        End Property

        ''' <summary>Draws the image in front of (or behind) the others of its part.</summary>
        Public Sub ChangeZOrder(order As ZOrder)
            If Owner Is Nothing Then Return
            Owner.Pics.Remove(Me)
            If order = ZOrder.BringToFront Then Owner.Pics.Add(Me) Else Owner.Pics.Insert(0, Me)
        End Sub
    End Class

    Public Class ImageCollection
        Implements IEnumerable
        Private ReadOnly mPart As TextPart
        Friend Sub New(part As TextPart)
            mPart = part
        End Sub

        ''' <summary>In the text at the position (-1: the input position); while the input position is at a table, into its current cell.</summary>
        Public Function Add(image As Image, textPosition As Integer) As Boolean
            Dim tbl = If(mPart.Doc IsNot Nothing AndAlso mPart Is mPart.Doc.Main, New TableCollection(mPart.Doc).GetItem(), Nothing)
            If tbl Is Nothing OrElse image.Owner IsNot Nothing Then Return Put(image, If(textPosition < 0, mPart.Selection.Start, textPosition), Nothing, 0)
            image.Owner = mPart
            image.mPos = tbl.mPos
            tbl.Current.Pics.Add(image)
            mPart.Doc.Changed(True)
            Return True
        End Function

        Public Function Add(image As Image, alignment As HorizontalAlignment, textPosition As Integer, mode As ImageInsertionMode) As Boolean
            image.Alignment = alignment
            image.InsertionMode = mode
            Return Add(image, textPosition)
        End Function

        ''' <summary>
        ''' MoveWithText: in the text at the position; else fixed on the page at the location measured
        ''' from the top left of the (main text's) paragraph at that position.
        ''' </summary>
        Public Function Add(image As Image, location As Point, textPosition As Integer, mode As ImageInsertionMode) As Boolean
            image.InsertionMode = mode
            Dim pos = If(textPosition < 0, mPart.Selection.Start, textPosition)
            If (mode And ImageInsertionMode.MoveWithText) <> 0 Then Return Put(image, pos, Nothing, 0)
            Dim l = mPart.Doc.LineOf(mPart.ParaStart(pos))
            Return Put(image, pos, location + New Size(l.Xs(0), l.Y), l.Page)
        End Function

        ''' <summary>Fixed at the location on the input position's page.</summary>
        Public Function Add(image As Image, location As Point, mode As ImageInsertionMode) As Boolean
            image.InsertionMode = mode
            Return Put(image, mPart.Selection.Start, location, mPart.Doc.PageOf(mPart, mPart.Selection.Start))
        End Function

        ''' <summary>Fixed at the location on the page.</summary>
        Public Function Add(image As Image, page As Integer, location As Point, mode As ImageInsertionMode) As Boolean
            image.InsertionMode = mode
            Return Put(image, mPart.Selection.Start, location, page)
        End Function

        Private Function Put(image As Image, pos As Integer, location As Point?, page As Integer) As Boolean
            If image.Owner IsNot Nothing Then Return False
            If image.Bmp Is Nothing Then
                ' No picture yet: the user picks the file.
                Using dlg As New OpenFileDialog With {.Filter = "Bilder (*.png;*.bmp;*.gif;*.jpg)|*.png;*.bmp;*.gif;*.jpg"}
                    If dlg.ShowDialog() <> DialogResult.OK Then Return False
                    image.FileName = dlg.FileName
                End Using
            End If
            image.Owner = mPart
            image.mPos = Math.Max(0, Math.Min(pos, mPart.Chars.Length))
            image.Absolute = location.HasValue
            If location.HasValue Then
                image.mLocation = location.Value
                image.AbsPage = Math.Max(1, page)
            End If
            mPart.Pics.Add(image)
            If mPart.Doc IsNot Nothing Then mPart.Doc.Changed(True)
            Return True
        End Function

        Public Function Remove(image As Image) As Boolean
            If image.Owner Is Nothing Then Return False
            image.Owner.Pics.Remove(image)
            If image.Owner.Doc IsNot Nothing Then image.Owner.Doc.Changed(True)
            image.Owner = Nothing
            Return True
        End Function

        ''' <summary>The first image with the name, or Nothing.</summary>
        Public Function GetItem(name As String) As Image
            Return mPart.Pics.FirstOrDefault(Function(i) i.Name = name)
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return mPart.Pics.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mPart.Pics.ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' A grid of cell texts anchored at a text position of the main text. CurRow/CurCol is the cell
    ''' with the input position; Sel* the selected cells.
    ''' </summary>
    Public Class Table
        Friend Owner As TextPart
        Friend mPos As Integer
        Friend ReadOnly Grid As New List(Of List(Of TableCell))
        Friend CurRow, CurCol As Integer
        Friend SelR0, SelC0, SelR1, SelC1 As Integer

        Friend Sub New(rows As Integer, columns As Integer)
            For r = 1 To rows
                Grid.Add(NewRow(columns))
            Next
            SelR1 = -1
        End Sub

        Friend Function CopyOf() As Table
            Dim c As New Table(0, 0)
            For Each row In Grid
                c.Grid.Add(row.Select(Function(x) New TableCell(c) With {.Text = x.Text, .Span = x.Span, .Pics = x.Pics.ToList()}).ToList())
            Next
            Return c
        End Function

        Friend Function NewRow(columns As Integer) As List(Of TableCell)
            Return Enumerable.Range(0, columns).Select(Function(i) New TableCell(Me)).ToList()
        End Function

        Friend ReadOnly Property ColumnCount As Integer
            Get
                Return If(Grid.Count = 0, 0, Grid.Max(Function(r) r.Sum(Function(c) c.Span)))
            End Get
        End Property

        Friend ReadOnly Property Current As TableCell
            Get
                Dim row = Grid(Math.Min(CurRow, Grid.Count - 1))
                Return row(Math.Min(CurCol, row.Count - 1))
            End Get
        End Property

        Friend Sub Changed()
            Grid.RemoveAll(Function(r) r.Count = 0)
            If Grid.Count = 0 Then
                Owner.TableList.Remove(Me)
            Else
                CurRow = Math.Min(CurRow, Grid.Count - 1)
                CurCol = Math.Min(CurCol, Grid(CurRow).Count - 1)
            End If
            If Owner.Doc IsNot Nothing Then Owner.Doc.Changed(True)
        End Sub

        Friend Sub SelectCells(r0 As Integer, c0 As Integer, r1 As Integer, c1 As Integer)
            SelR0 = r0 : SelC0 = c0 : SelR1 = r1 : SelC1 = c1
            If Owner.Doc IsNot Nothing Then Owner.Doc.Changed()
        End Sub

        Public ReadOnly Property Columns As TableLineCollection
            Get
                Return New TableLineCollection(Me, False)
            End Get
        End Property

        Public ReadOnly Property Rows As TableLineCollection
            Get
                Return New TableLineCollection(Me, True)
            End Get
        End Property

        Public ReadOnly Property Cells As TableCellCollection
            Get
                Return New TableCellCollection(Me)
            End Get
        End Property

        Public Sub [Select]()
            SelectCells(0, 0, Grid.Count - 1, ColumnCount - 1)
        End Sub

        ''' <summary>Joins the selected cells of each row into its first one.</summary>
        Public Sub MergeCells()
            If SelR1 < 0 Then Return
            For r = SelR0 To SelR1
                Dim row = Grid(r)
                Dim c1 = Math.Min(SelC1, row.Count - 1)
                If c1 <= SelC0 Then Continue For
                Dim first = row(SelC0)
                For c = SelC0 + 1 To c1
                    first.Span += row(c).Span
                    If row(c).Text <> "" Then first.Text = (first.Text & " " & row(c).Text).Trim()
                Next
                row.RemoveRange(SelC0 + 1, c1 - SelC0)
            Next
            SelR1 = -1
            Changed()
        End Sub

        ''' <summary>Splits the current cell back into single cells.</summary>
        Public Sub SplitCells()
            Dim cell = Current
            Dim row = Grid(CurRow)
            For i = 2 To cell.Span
                row.Insert(row.IndexOf(cell) + 1, New TableCell(Me))
            Next
            cell.Span = 1
            Changed()
        End Sub

        ''' <summary>Splits the table above (Before) or below (After) the current row; the rest becomes a table of its own behind a new paragraph.</summary>
        Public Sub Split(position As TableAddPosition)
            Dim at = If(position = TableAddPosition.Before, CurRow, CurRow + 1)
            If at <= 0 OrElse at >= Grid.Count Then Return
            Dim rest As New Table(0, 0) With {.Owner = Owner}
            rest.Grid.AddRange(Grid.Skip(at))
            For Each row In rest.Grid
                For Each c In row
                    c.Table = rest
                Next
            Next
            Grid.RemoveRange(at, Grid.Count - at)
            Owner.Edit(mPos, 0, vbLf, Owner.FormatAt(mPos, 0))
            rest.mPos = mPos + 1
            Owner.TableList.Add(rest)
            Changed()
        End Sub
    End Class

    Public Class TableCell
        Friend Table As Table
        Public Property Text As String = ""
        Friend Span As Integer = 1
        ''' <summary>Images in the cell, drawn under its text.</summary>
        Friend Pics As New List(Of Image)
        Public ReadOnly Property CellFormat As New TableCellFormat

        Friend Sub New(table As Table)
            Me.Table = table
        End Sub

        ''' <summary>Twips: the text width shared by the columns.</summary>
        Public ReadOnly Property Width As Integer
            Get
                Return Document.TextWidth \ Math.Max(1, Table.ColumnCount) * Span
            End Get
        End Property

        Public Sub [Select]()
            Dim r = Table.Grid.FindIndex(Function(row) row.Contains(Me))
            Dim c = Table.Grid(r).IndexOf(Me)
            Table.SelectCells(r, c, r, c)
        End Sub

        ''' <summary>Makes it the cell with the input position.</summary>
        Friend Sub MakeCurrent()
            Table.CurRow = Table.Grid.FindIndex(Function(row) row.Contains(Me))
            Table.CurCol = Table.Grid(Table.CurRow).IndexOf(Me)
        End Sub
    End Class

    Public Class TableCellFormat
        Public Property VerticalAlignment As VerticalAlignment
    End Class

    Public Class TableCellCollection
        Private ReadOnly mTable As Table
        Friend Sub New(table As Table)
            mTable = table
        End Sub
        Public Function GetItem() As TableCell
            Return mTable.Current
        End Function
        ''' <summary>Removes the current cell from its row.</summary>
        Public Function Remove() As Boolean
            mTable.Grid(mTable.CurRow).Remove(mTable.Current)
            mTable.Changed()
            Return True
        End Function
    End Class

    ''' <summary>The columns or the rows of a table; GetItem is the one with the current cell.</summary>
    Public Class TableLineCollection
        Private ReadOnly mTable As Table
        Private ReadOnly mRows As Boolean
        Friend Sub New(table As Table, rows As Boolean)
            mTable = table
            mRows = rows
        End Sub
        Public Function GetItem() As TableLineCollection
            Return Me
        End Function
        ''' <summary>Selects the current column or row.</summary>
        Public Sub [Select]()
            If mRows Then mTable.SelectCells(mTable.CurRow, 0, mTable.CurRow, mTable.ColumnCount - 1) Else mTable.SelectCells(0, mTable.CurCol, mTable.Grid.Count - 1, mTable.CurCol)
        End Sub
        ''' <summary>Inserts count empty columns or rows before or after the current one.</summary>
        Public Function Add(position As TableAddPosition, Optional count As Integer = 1) As Boolean
            Dim t = mTable
            Dim at = If(mRows, t.CurRow, t.CurCol) + If(position = TableAddPosition.Before, 0, 1)
            For i = 1 To count
                If mRows Then
                    t.Grid.Insert(at, t.NewRow(t.ColumnCount))
                Else
                    For Each row In t.Grid
                        row.Insert(Math.Min(at, row.Count), New TableCell(t))
                    Next
                End If
            Next
            If position = TableAddPosition.Before AndAlso mRows Then t.CurRow += count
            If position = TableAddPosition.Before AndAlso Not mRows Then t.CurCol += count
            t.Changed()
            Return True
        End Function
        Public Function Remove() As Boolean
            If mRows Then
                mTable.Grid.RemoveAt(mTable.CurRow)
            Else
                For Each row In mTable.Grid
                    If mTable.CurCol < row.Count Then row.RemoveAt(mTable.CurCol)
                Next
            End If
            mTable.Changed()
            Return True
        End Function
    End Class

    ''' <summary>Tables of the main text; GetItem is the one at the input position.</summary>
    Public Class TableCollection
        Private ReadOnly mDoc As Document
        Friend Sub New(doc As Document)
            mDoc = doc
        End Sub
        ''' <summary>Inserts a table of rows × columns at the input position.</summary>
        Public Function Add(rows As Integer, columns As Integer) As Boolean
            If rows < 1 OrElse columns < 1 Then Return False
            Dim t As New Table(rows, columns) With {.Owner = mDoc.Main, .mPos = mDoc.Main.Selection.Start}
            mDoc.Main.TableList.Add(t)
            mDoc.Changed(True)
            Return True
        End Function
        Public Function GetItem() As Table
            Dim pos = mDoc.Main.Selection.Start
            ' Only a table anchored exactly at the input position is found here, unlike TX Text
            ' Control, where the input position can be anywhere inside a table's cells and GetItem
            ' still returns that table.
            Return mDoc.Main.TableList.FirstOrDefault(Function(t) t.mPos = pos)
        End Function
        Public Function Remove() As Boolean
            Dim t = GetItem()
            If t Is Nothing Then Return False
            mDoc.Main.TableList.Remove(t)
            mDoc.Changed(True)
            Return True
        End Function
        Public Property GridLines As Boolean
            Get
                Return mDoc.GridLines
            End Get
            Set(value As Boolean)
                mDoc.GridLines = value
                mDoc.Changed()
            End Set
        End Property
    End Class

End Namespace

Namespace TXTextControl.DocumentServer.Fields

    ''' <summary>A view on an ApplicationField.</summary>
    Public MustInherit Class FormField
        Public ReadOnly Property ApplicationField As ApplicationField
        Protected Sub New(field As ApplicationField)
            ApplicationField = field
        End Sub
        Public Property Name As String
            Get
                Return ApplicationField.Name
            End Get
            Set(value As String)
                ApplicationField.Name = value
            End Set
        End Property
        Public Property Text As String
            Get
                Return ApplicationField.Text
            End Get
            Set(value As String)
                ApplicationField.Text = value
            End Set
        End Property
    End Class

    ''' <summary>A form text field.</summary>
    Public Class FormText
        Inherits FormField
        Friend Const FieldTypeName As String = "TXClasses.Components.FormatComponents.FormTextField"
        Public Sub New()
            MyBase.New(New ApplicationField(FieldTypeName))
        End Sub
        Public Sub New(field As ApplicationField)
            MyBase.New(field)
        End Sub
        Public Property ID As Integer
            Get
                Return ApplicationField.ID
            End Get
            Set(value As Integer)
                ApplicationField.ID = value
            End Set
        End Property
        Public Property HelpText As String
            Get
                Return ApplicationField.HelpText
            End Get
            Set(value As String)
                ApplicationField.HelpText = value
            End Set
        End Property
        Public Property StatusText As String
            Get
                Return ApplicationField.StatusText
            End Get
            Set(value As String)
                ApplicationField.StatusText = value
            End Set
        End Property
    End Class

    ''' <summary>A form checkbox.</summary>
    Public Class FormCheckBox
        Inherits FormField
        Friend Const FieldTypeName As String = "TXClasses.Components.FormatComponents.FormCheckBox"
        Public Sub New()
            MyBase.New(New ApplicationField(FieldTypeName))
        End Sub
        Public Sub New(field As ApplicationField)
            MyBase.New(field)
        End Sub
        Public Property Checked As Boolean
            Get
                Return ApplicationField.Checked
            End Get
            Set(value As Boolean)
                ApplicationField.Checked = value
            End Set
        End Property
        Public Property Enabled As Boolean
            Get
                Return ApplicationField.Enabled
            End Get
            Set(value As Boolean)
                ApplicationField.Enabled = value
            End Set
        End Property
    End Class

End Namespace
