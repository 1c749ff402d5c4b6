' Hosts a TXTextControl editor inside a WinForms user control and exposes document commands (load,
' save, format, tables, images) as public methods for other forms to call. Clicking form fields in
' a loaded document opens input dialogs. Their results go back into the field text and into
' xmlDocument, whose description nodes are matched to fields by numeric ID. Signature and drawing
' fields are turned into images, and drawing bitmaps are kept in bmpDrafts under the same ID so a
' later click on the image can edit them again. For kiosk use, CheckForKiosk cuts marked sections
' out into mTextArea, the next and back buttons page through them, and BuildDocument joins them
' into one output document.
Namespace SignatureServer


''' <summary>
''' A UserControl around textControl1. The mViewMode, mDocumentChanged and mDocumentFileName fields
''' hold the editor state that the public Document_* methods read and update.
''' </summary>
Public Class ControlTextView
  Inherits System.Windows.Forms.UserControl


#Region "Eigenscahften"

  '********************************************************************************
  ' Desc.: UserControl für die Bearbeitung von 
  '        eForm und SOAP-Dokumenten
  '********************************************************************************


#Region "Enumerations"
  ''' <summary>
  ''' Chosen through the ViewMode property: Word gives page view with both rulers, Email a simple
  ''' control without rulers, and Sign page view without rulers in read-and-select mode.
  ''' </summary>
  Enum ViewModeEnum
    Word
    Email
    Sign
  End Enum
#End Region

  ''' <summary>
  ''' Backing field for ViewMode; the setter stores it only after the text control and rulers have
  ''' been reconfigured.
  ''' </summary>
  Private mViewMode As ViewModeEnum

#Region "Funktionen"

  ''' <summary>
  ''' Packs the color into the integer layout that ColorDialog.CustomColors expects: blue in bits 16
  ''' to 23, green in 8 to 15, red in 0 to 7, with alpha dropped. Pure red (255, 0, 0) gives 255,
  ''' and pure blue (0, 0, 255) gives 255 &lt;&lt; 16 = 16711680.
  ''' </summary>
  Private Function BGRFromColor(ByVal c As Drawing.Color) As Integer
    Return CInt(c.B) << 16 Or CInt(c.G) << 8 Or c.R
  End Function


  ''' <summary>
  ''' Dirty flag. ControlTextView_Changed sets it, the successful loads and saves below clear it,
  ''' and CheckDocumentChanged reads it before a new document or a load replaces the content.
  ''' </summary>
  Private mDocumentChanged As Boolean = False

#End Region

#Region "Properties"

  ''' <summary>
  ''' Default until a load or save stores a real path. This name has no directory part, so
  ''' CheckFilePath returns False and Document_Save does nothing for a document that was never
  ''' saved.
  ''' </summary>
  Private mDocumentFileName As String = "untitled.tx"
  ''' <summary>
  ''' Lower-case extension that both file dialogs use to preselect the filter entry. The property
  ''' setter lower-cases it, so ".RTF" and ".rtf" pick the same entry.
  ''' </summary>
  Private mDocumentFileExtension As String = ".tx"

  ''' <summary>
  ''' Custom color list shared by the three color dialogs. Each time a dialog opens it appends the
  ''' current color while fewer than 16 are stored, so the list keeps the first 16 colors seen,
  ''' repeats included.
  ''' </summary>
  Private Document_CustomColors As New Collections.Generic.List(Of Integer)

#End Region

#End Region


#Region "Events"

  ''' <summary>
  ''' The callbacks are plain public delegate fields rather than events, so assigning one replaces
  ''' any earlier handler. Every call site in this class checks for Nothing before invoking.
  ''' </summary>
  Public Delegate Sub DelegateOnChanged(ByVal sender As Object, ByVal e As System.EventArgs)
  Public OnChanged As DelegateOnChanged = Nothing

  Public Delegate Sub DelegateOnPageChanged(ByVal sender As Object, ByVal e As System.EventArgs)
  Public OnPageChanged As DelegateOnChanged = Nothing

  Public Delegate Sub DelegateOnVScroll(ByVal sender As Object, ByVal e As System.EventArgs)
  Public OnVScroll As DelegateOnChanged = Nothing

  ''' <summary>
  ''' Called after a captured signature has been placed in the document and added to signatures. It
  ''' receives the signature value and the bitmap shown in the document.
  ''' </summary>
  Public Delegate Sub DelegateOnSignature(ByVal SignatureXMLData As String, ByVal SignatureImage As Drawing.Image)
  Public OnSignature As DelegateOnSignature = Nothing

#End Region

  '2011-12-20: Complex/Waitinglist only: 
  Public PatientIndex As Integer = 0
  ''' <summary>
  ''' INI-formatted text. The signature branch of textControl1_TextFieldClicked parses it to build
  ''' the signer name when the field has no help text.
  ''' </summary>
  Public infoData As String = ""

  ''' <summary>
  ''' mFontInfo is read once in the constructor. Document_InsertCheckbox takes its FamilyName and
  ''' Dpi for the selection font, and the click handler swaps a checkbox's text between Label and
  ''' SourceFile.
  ''' </summary>
  Private mFontInstaller As New FontInstaller()
  Private mFontInfo As FontInstaller.FontInfo = Nothing

  ''' <summary>
  ''' Field descriptions. The child elements of the element looked up with resource 18957 carry an
  ''' ID that is matched against form field and image IDs. They also hold label, column, help text
  ''' and values elements, which the click handlers read and update.
  ''' </summary>
  Public xmlDocument As New System.Xml.XmlDocument()
  ''' <summary>
  ''' Drawing bitmaps keyed by the form field ID of the drawing field. The inserted image gets the
  ''' same ID, so textControl1_ImageClicked can fetch the bitmap to edit it again; a missing key
  ''' reads as Nothing.
  ''' </summary>
  Private bmpDrafts As New Hashtable()
  ''' <summary>
  ''' Signature values in the order they were captured; nothing in this class removes entries.
  ''' </summary>
  Public signatures As New Collections.Generic.List(Of String)


#Region "New"

  Public Sub New()

    ' Dieser Aufruf ist für den Designer erforderlich.
    InitializeComponent()


    ' The kiosk navigation panel stays hidden until CheckForKiosk finds marked sections.
    mPnlFirmaSink.Visible = False


    'Die Word-Ansicht soll als Standard verwendet werden
    ViewMode = ViewModeEnum.Sign


    'Alle Reste löschen
    textControl1.Text = ""
    textControl1.Clear()

    'Hyphenation
    textControl1.IsHyphenationEnabled = False

    'Spell-Checker
    textControl1.IsSpellCheckingEnabled = False

    'Rulers
    mrulerBarHorizontal.Visible = False
    mrulerBarVertical.Visible = False
    mButtonBar.Visible = False


    ' Fetched once at construction and reused by every checkbox insertion and checkbox click.
    mFontInfo = mFontInstaller.GetFontInfo()

  End Sub

  Protected Overrides Sub Finalize()
    MyBase.Finalize()
  End Sub


#End Region


#Region "Settings"


  ''' <summary>
  ''' Sets the text control's layout for the chosen mode. Within this setter only Sign changes
  ''' EditMode; Word and Email leave it as it was. After the constructor's Sign mode, the editor
  ''' therefore stays in read-and-select mode unless other code changes EditMode.
  ''' </summary>
  Public Property ViewMode() As ViewModeEnum
    Get
      Return mViewMode
    End Get
    Set(ByVal Value As ViewModeEnum)

      Select Case Value

        Case ViewModeEnum.Word
          textControl1.ViewMode = TXTextControl.ViewMode.PageView
          mrulerBarHorizontal.Visible = True
          mrulerBarVertical.Visible = True


        Case ViewModeEnum.Email
          textControl1.ViewMode = TXTextControl.ViewMode.SimpleControl
          mrulerBarHorizontal.Visible = False
          mrulerBarVertical.Visible = False

        Case ViewModeEnum.Sign
          textControl1.ViewMode = TXTextControl.ViewMode.PageView
          textControl1.EditMode = TXTextControl.EditMode.ReadAndSelect


          mrulerBarHorizontal.Visible = False
          mrulerBarVertical.Visible = False

      End Select

      mViewMode = Value

    End Set
  End Property

#Region "Document"


  Public Property Document_FileName() As String
    Get
      Return mDocumentFileName
    End Get
    Set(ByVal Value As String)
      mDocumentFileName = Value
    End Set
  End Property

  ''' <summary>
  ''' The name without its directory; a stored "docs\a.tx" gives "a.tx".
  ''' </summary>
  Public ReadOnly Property Document_FileNameShort() As String
    Get
      Return System.IO.Path.GetFileName(mDocumentFileName)
    End Get
  End Property

  Public Property Document_FileExtension() As String
    Get
      Return mDocumentFileExtension
    End Get
    Set(ByVal Value As String)
      ' Lower-cased on write so that the Select Case blocks in the file dialogs, which compare
      ' against lower-case literals, match whatever casing the caller used.
      mDocumentFileExtension = Value.ToLower
    End Set
  End Property


#End Region


  ''' <summary>
  ''' Writes into the header of the section returned by Sections.GetItem() and creates that header
  ''' on first use. The text replaces the header's current selection. InsertTextInFooter does the
  ''' same for the footer.
  ''' </summary>
  Public Sub InsertTextInHeader(ByVal str As String)

    Dim sec As TXTextControl.Section = textControl1.Sections.GetItem()
    Dim hF As TXTextControl.HeaderFooter = sec.HeadersAndFooters.GetItem(TXTextControl.HeaderFooterType.Header)

    'If used first time, add header/footer
    If hF Is Nothing Then
      ' hF is still Nothing after Add, so the new header is fetched again with the same GetItem
      ' call.
      sec.HeadersAndFooters.Add(TXTextControl.HeaderFooterType.Header)
      hF = sec.HeadersAndFooters.GetItem(TXTextControl.HeaderFooterType.Header)
    End If

    hF.Selection.Text = str

  End Sub


  Public Sub InsertTextInFooter(ByVal str As String)

    Dim sec As TXTextControl.Section = textControl1.Sections.GetItem()
    Dim hF As TXTextControl.HeaderFooter = sec.HeadersAndFooters.GetItem(TXTextControl.HeaderFooterType.Footer)

    'If used first time, add header/footer
    If hF Is Nothing Then
      sec.HeadersAndFooters.Add(TXTextControl.HeaderFooterType.Footer)
      hF = sec.HeadersAndFooters.GetItem(TXTextControl.HeaderFooterType.Footer)
    End If

    hF.Selection.Text = str

  End Sub
  ''' <summary>
  ''' Replaces the main text selection, or inserts at the caret when nothing is selected.
  ''' </summary>
  Public Sub InsertTextInMain(ByVal str As String)
    textControl1.Selection.Text = str
  End Sub


  ''' <summary>
  ''' Sends the text to whichever text part TextParts.GetItem() returns. Header/footer and main text
  ''' are handled; any other part type falls through without writing.
  ''' </summary>
  Public Sub InsertTextInSelection(ByVal str As String)

    Dim tp As Object = textControl1.TextParts.GetItem()
    If TypeOf tp Is TXTextControl.HeaderFooter Then
      Dim hf As TXTextControl.HeaderFooter = CType(tp, TXTextControl.HeaderFooter)
      hf.Selection.Text = str
    ElseIf TypeOf tp Is TXTextControl.MainText Then
      Dim mT As TXTextControl.MainText = CType(tp, TXTextControl.MainText)
      mT.Selection.Text = str
    End If

  End Sub

#End Region

#Region "Methods"

#Region "DocumentOperations"


  ''' <summary>
  ''' The result of CheckDocumentChanged is ignored, so the content is reset whether the user saved,
  ''' declined or cancelled the save dialog.
  ''' </summary>
  Public Sub Document_New()

    'Changed Document speichern?
    CheckDocumentChanged()

    textControl1.ResetContents()
    mDocumentChanged = False
    mDocumentFileName = ResourceStrings.LookupString(19981)

    'Change measuring unit
    textControl1.PageUnit = TXTextControl.MeasuringUnit.Centimeter

    'Format page to a4
    textControl1.PageSize = New TXTextControl.PageSize(210, 297)

  End Sub

  ''' <summary>
  ''' Loads without a save prompt and without touching mDocumentChanged or mDocumentFileName.
  ''' </summary>
  Public Function Document_LoadFromMemory(ByVal DocMemory() As Byte, ByVal binaryStreamType As TXTextControl.BinaryStreamType) As Boolean

    Dim txh = New TXHelperClass(textControl1)
    If txh.LoadFromMemory(DocMemory, binaryStreamType) Then

      Dim newID As Integer = 0

      ' Renumbers every image in enumeration order, so three images get IDs 0, 1 and 2 whatever
      ' IDs the data held. These IDs are what textControl1_ImageClicked looks up in xmlDocument
      ' and bmpDrafts.
      For Each TextImage As TXTextControl.Image In textControl1.Images
        TextImage.ID = newID
        newID += 1
      Next
      Return True
    Else

      Return False

    End If


  End Function

  ''' <summary>
  ''' Prompts to save pending changes first. On success the file becomes the document name and the
  ''' dirty flag is cleared. On failure a message is shown and the old name is kept.
  ''' </summary>
  Public Function Document_Load(ByVal FileName As String) As Boolean

    'Changed Document speichern
    CheckDocumentChanged()

    Dim txh = New TXHelperClass(textControl1)

    If txh.LoadFromFile(FileName) Then
      mDocumentChanged = False
      mDocumentFileName = FileName
      Return True
    Else
      MessageBox.Show("Dokument " + FileName + " konnte nicht geöffnet werden!", "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
      Return False
    End If

  End Function

  Public Function Document_Load(ByVal FileName As String, ByVal DirectoryPath As String) As Boolean

    'Changed Document speichern
    CheckDocumentChanged()

    ' The file picked in the dialog decides what is loaded; the dialog starts in DirectoryPath.
    Dim DialogOpenFileName As New OpenFileDialog

    With DialogOpenFileName
      .InitialDirectory = DirectoryPath
      .Filter = ResourceStrings.LookupString(20039)

      ' Maps the current extension to a one-based entry of the resource filter string: ".tx" 1,
      ' ".txo" 2, ".tif" 3, ".rtf" 4, ".html" 5, ".pdf" 6, and anything else 1. Document_SaveAs
      ' uses the same table.
      Select Case mDocumentFileExtension
        Case ".tx"
          .FilterIndex = 1
        Case ".txo"
          .FilterIndex = 2
        Case ".tif"
          .FilterIndex = 3
        Case ".rtf"
          .FilterIndex = 4
        Case ".html"
          .FilterIndex = 5
        Case ".pdf"
          .FilterIndex = 6
        Case Else
          .FilterIndex = 1
      End Select

      ' Cancelling returns False and leaves the document, its name and the flag untouched.
      If .ShowDialog = DialogResult.OK Then

        Dim txh = New TXHelperClass(textControl1)

        If txh.LoadFromFile(.FileName) Then
          mDocumentChanged = False
          mDocumentFileName = DialogOpenFileName.FileName
          Return True
        Else
          MessageBox.Show("Dokument konnte nicht geöffnet werden oder bereits geöffnet sein!", "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
          Return False
        End If

      Else
        Return False

      End If
    End With

  End Function


  ''' <summary>
  ''' True only when a name is set and it has a directory part. "untitled.tx" has none and gives
  ''' False, while "docs\a.tx" gives True. Whether the file exists is not checked.
  ''' </summary>
  Public Function CheckFilePath() As Boolean

    If mDocumentFileName <> "" Then
      If System.IO.Path.GetDirectoryName(mDocumentFileName) <> "" Then
        Return True
      Else
        Return False
      End If
    Else
      Return False
    End If

  End Function
  ''' <summary>
  ''' Saves to the stored name only when CheckFilePath passes. Otherwise it returns False without a
  ''' message, so callers have to fall back to a Save As method.
  ''' </summary>
  Public Function Document_Save() As Boolean


    If CheckFilePath() Then

      Dim txh = New TXHelperClass(textControl1)
      Dim suc As Boolean = txh.SaveToFile(mDocumentFileName)

      If suc Then
        mDocumentChanged = False
        Return True
      Else
        MessageBox.Show("Dokument konnte nicht gespeichert oder überschrieben werden!", "Fehler")
        Return False
      End If

    End If

    Return False

  End Function

  ''' <summary>
  ''' Dialog-based Save As. On success the chosen file becomes the document name. Unlike the
  ''' one-argument overload, it leaves mDocumentChanged as it was.
  ''' </summary>
  Public Function Document_SaveAs(ByVal FileName As String, ByVal DirectoryPath As String) As Boolean

    Dim DialogSaveFileName As New SaveFileDialog

    With DialogSaveFileName
      .InitialDirectory = DirectoryPath
      .Filter = ResourceStrings.LookupString(20039)

      .FileName = FileName

      Select Case mDocumentFileExtension
        Case ".tx"
          .FilterIndex = 1
        Case ".txo"
          .FilterIndex = 2
        Case ".tif"
          .FilterIndex = 3
        Case ".rtf"
          .FilterIndex = 4
        Case ".html"
          .FilterIndex = 5
        Case ".pdf"
          .FilterIndex = 6
        Case Else
          .FilterIndex = 1
      End Select

      If .ShowDialog = DialogResult.OK Then

        Dim txh = New TXHelperClass(textControl1)

        If txh.SaveToFile(DialogSaveFileName.FileName) Then
          mDocumentFileName = DialogSaveFileName.FileName
          Return True
        Else
          MessageBox.Show(ResourceStrings.LookupString(20324) & DialogSaveFileName.FileName, "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
          Return False
        End If

      Else
        Return False
      End If
    End With

  End Function

  ''' <summary>
  ''' Saves straight to FileName without a dialog. Success clears the dirty flag and adopts the
  ''' name; failure shows the resource message followed by the file name.
  ''' </summary>
  Public Function Document_SaveAs(ByVal FileName As String) As Boolean


    Dim txh = New TXHelperClass(textControl1)
    Dim suc As Boolean = txh.SaveToFile(FileName)

    If suc Then
      mDocumentChanged = False
      mDocumentFileName = FileName
      Return True
    Else
      MessageBox.Show(ResourceStrings.LookupString(20324) & FileName, "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
      Return False
    End If


  End Function

  ''' <summary>
  ''' Loads without the save prompt. The dirty flag stays as it was and only the name is updated.
  ''' </summary>
  Public Function Document_LoadFromFile(ByVal FullFileName As String) As Boolean

    Dim txh = New TXHelperClass(textControl1)

    If txh.LoadFromFile(FullFileName) Then
      mDocumentFileName = FullFileName
      Return True
    Else
      Return False
    End If
  End Function
  ''' <summary>
  ''' Writes a copy only. Neither the document name nor the dirty flag changes, so the editor keeps
  ''' pointing at its previous file.
  ''' </summary>
  Public Function Document_SaveToFile(ByVal FullFileName As String) As Boolean

    Dim txh = New TXHelperClass(textControl1)

    If txh.SaveToFile(FullFileName) Then
      Return True
    Else
      Return False
    End If

  End Function
  ''' <summary>
  ''' Lets callers clear or force the flag; CheckDocumentChanged prompts only when it is True.
  ''' </summary>
  Public Property Document_Changed() As Boolean
    Get
      Return mDocumentChanged
    End Get
    Set(ByVal Value As Boolean)
      mDocumentChanged = Value
    End Set
  End Property

  ''' <summary>
  ''' Returns True only when there were changes, the user chose to save, picked a file, and the save
  ''' worked. Declining, cancelling the dialog, a failed save and no pending changes all return
  ''' False. The callers in this class ignore the result, so none of these stops the load or reset
  ''' that follows.
  ''' </summary>
  Public Function CheckDocumentChanged() As Boolean

    If mDocumentChanged = True Then

      Dim txh = New TXHelperClass(textControl1)

      Select Case MessageBox.Show("Änderungen vorhanden!" & vbLf & "Dokument speichern?", "Warnung!", MessageBoxButtons.YesNo)

        Case Windows.Forms.DialogResult.Yes

          ' The dialog opens on the current document's folder and name; for a bare name such as
          ' "untitled.tx" the directory is empty.
          Dim DirectoryPath As String = System.IO.Path.GetDirectoryName(mDocumentFileName)
          Dim FileName As String = System.IO.Path.GetFileName(mDocumentFileName)

          Dim DialogSaveFileName As New SaveFileDialog
          DialogSaveFileName.Filter = "Dokumente (*.tx;*.rtf;*.doc;*.tif;*.pdf;*.html)|*.tx;*.rtf;*.doc;*.tif;*.pdf;*.html"
          DialogSaveFileName.InitialDirectory = DirectoryPath
          DialogSaveFileName.FileName = FileName

          If DialogSaveFileName.ShowDialog = DialogResult.OK Then

            ' Both branches try the same save and set the same state, so an existing target and a
            ' new one behave alike.
            If IO.File.Exists(DialogSaveFileName.FileName) Then
              If txh.SaveToFile(DialogSaveFileName.FileName) Then
                mDocumentChanged = False
                mDocumentFileName = DialogSaveFileName.FileName
                Return True
              Else
                MessageBox.Show("Dokument konnte nicht gespeichert oder überschrieben werden!", ResourceStrings.LookupString(18820), MessageBoxButtons.OK, MessageBoxIcon.Error)
              End If
            Else
              If txh.SaveToFile(DialogSaveFileName.FileName) Then
                mDocumentChanged = False
                mDocumentFileName = DialogSaveFileName.FileName
                Return True
              Else
                MessageBox.Show("Dokument konnte nicht gespeichert oder überschrieben werden!", ResourceStrings.LookupString(18820), MessageBoxButtons.OK, MessageBoxIcon.Error)
              End If
            End If
          End If

        Case Windows.Forms.DialogResult.No
          Return False

      End Select

      Return False

    Else
      Return False
    End If
  End Function

#End Region

#Region "Page"

  ''' <summary>
  ''' Any change marks the document dirty before OnChanged receives the original sender and
  ''' arguments.
  ''' </summary>
  Private Sub ControlTextView_Changed(ByVal sender As Object, ByVal e As EventArgs)
    mDocumentChanged = True
    If Not OnChanged Is Nothing Then
      OnChanged.Invoke(sender, e)
    End If
  End Sub

  Public Sub Document_SeiteEinrichten()
    ' The integer passed to SectionFormatDialog differs by caller in this class: 0 here, 1 for
    ' header/footer, 2 for columns and 3 for borders.
    textControl1.SectionFormatDialog(0)
  End Sub

  Public Sub Document_Seitenansicht()

    'create a new empty printdoc
    Dim printDoc As New System.Drawing.Printing.PrintDocument

    ' The preview runs on a fresh PrintDocument with default printer settings.
    textControl1.PrintPreview(printDoc)


  End Sub
#End Region

#Region "Edit"
  Public Sub Document_Undo()
    textControl1.Undo()
  End Sub

  Public Sub Document_Redo()
    textControl1.Redo()
  End Sub

  Public Sub Document_Cut()
    textControl1.Cut()
  End Sub

  Public Sub Document_Copy()
    textControl1.Copy()
  End Sub

  Public Sub Document_Paste()
    textControl1.Paste()
  End Sub

  Public Sub Document_Find()
    textControl1.Find()
  End Sub

  Public Sub Document_Replace()
    textControl1.Replace()
  End Sub

#End Region

#Region "View"

  ''' <summary>
  ''' Changes only the text control's layout; mViewMode and the rulers keep the values the ViewMode
  ''' property set.
  ''' </summary>
  Public Sub Document_ViewNormal()
    textControl1.ViewMode = TXTextControl.ViewMode.Normal
  End Sub

  Public Sub Document_ViewLayout()
    textControl1.ViewMode = TXTextControl.ViewMode.PageView
  End Sub
#End Region

#Region "Insert"

  ''' <summary>
  ''' Add is called even when the header already exists, and the header is then activated.
  ''' InsertTextInHeader checks for an existing header first instead.
  ''' </summary>
  Public Sub Document_ShowHeader()
    textControl1.Sections.GetItem.HeadersAndFooters.Add(TXTextControl.HeaderFooterType.Header)
    textControl1.Sections.GetItem.HeadersAndFooters.GetItem(TXTextControl.HeaderFooterType.Header).Activate()
  End Sub
  Public Sub Document_ShowFooter()
    textControl1.Sections.GetItem.HeadersAndFooters.Add(TXTextControl.HeaderFooterType.Footer)
    textControl1.Sections.GetItem.HeadersAndFooters.GetItem(TXTextControl.HeaderFooterType.Footer).Activate()
  End Sub

  ''' <summary>
  ''' Errors from loading into the selection are shown with the full exception text, stack trace
  ''' included.
  ''' </summary>
  Public Sub Document_InsertFile()

    Try
      textControl1.Selection.Load()

    Catch ex As Exception
      MessageBox.Show(ex.ToString())
    End Try

  End Sub

  ''' <summary>
  ''' The image has no source of its own. It is added with SaveAsData so its data is stored in the
  ''' document, with -1 as the text position. An error shows a message and returns False.
  ''' </summary>
  Public Function Document_InsertImage() As Boolean

    Dim txImage As TXTextControl.Image = New TXTextControl.Image()

    With txImage
      .SaveMode = TXTextControl.ImageSaveMode.SaveAsData
    End With

    Try

      textControl1.Images.Add(txImage, TXTextControl.HorizontalAlignment.Left, -1, TXTextControl.ImageInsertionMode.AboveTheText)
      Return True

    Catch ex As Exception

      MessageBox.Show(ex.Message, System.Windows.Forms.Application.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
      Return False

    End Try

  End Function

  ''' <summary>
  ''' The ByRef arguments carry the dialog's filter entry and folder between calls. After a
  ''' successful pick they hold the chosen filter index and the picked file's folder; on cancel they
  ''' come back unchanged.
  ''' </summary>
  Public Function Document_InsertImage(ByRef DialogFilterIndex As Integer, ByRef DialogInitialDirectory As String) As Boolean

    Dim DialogOpenImage As New OpenFileDialog

    With DialogOpenImage

      .InitialDirectory = DialogInitialDirectory
      .Filter = "Bilder (*.tif;*.bmp;*.gif;*.dib;*.ico;*.jpg)|*.tif;*.bmp;*.gif;*.dib;*.ico;*.jpg"
      .FilterIndex = DialogFilterIndex
      .RestoreDirectory = True

      If .ShowDialog = DialogResult.OK Then

        DialogFilterIndex = DialogOpenImage.FilterIndex
        DialogInitialDirectory = System.IO.Path.GetDirectoryName(DialogOpenImage.FileName)

        ' Image.FromFile sits before the Try, so an unreadable file throws to the caller instead
        ' of reaching the message box. The Finally disposes img once the text control image has
        ' been added.
        Dim img As Drawing.Image = Drawing.Image.FromFile(DialogOpenImage.FileName)
        Dim txImage As New TXTextControl.Image(img)

        With txImage
          .SaveMode = TXTextControl.ImageSaveMode.SaveAsData
        End With


        'resize the image.
        Try

          ' Inside a table cell the image is fitted to the cell width. A cell 300 pixels wide and
          ' an image 600 pixels wide give ScaleRatio 0.5 and 50 percent scaling. A 150-pixel image
          ' gives 200 percent, since the ratio has no upper limit.
          Dim tbl As TXTextControl.Table = textControl1.Tables.GetItem()

          If tbl IsNot Nothing Then
            Dim tblCell As TXTextControl.TableCell = tbl.Cells.GetItem()
            If tblCell IsNot Nothing Then
              'Set alignment
              tblCell.CellFormat.VerticalAlignment = TXTextControl.VerticalAlignment.Top
              Dim ScaleRatio As Single = GraphicsHelper.TwipsToPixelsX(textControl1, tblCell.Width) / img.Width
              'reduce image size
              txImage.HorizontalScaling = CInt(Fix(ScaleRatio * 100))
              txImage.VerticalScaling = CInt(Fix(ScaleRatio * 100))

              txImage.Alignment = TXTextControl.HorizontalAlignment.Center
            End If
          End If

          textControl1.Images.Add(txImage, TXTextControl.HorizontalAlignment.Left, -1, TXTextControl.ImageInsertionMode.AboveTheText)
          Return True

        Catch ex As Exception

          MessageBox.Show(ex.Message, System.Windows.Forms.Application.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
          Return False

        Finally
          img.Dispose()
        End Try

      Else
        Return False

      End If
    End With

  End Function


  ''' <summary>
  ''' Adds a frame of 2268 by 2268 that pushes the surrounding text aside (DisplaceText). An error
  ''' shows its message with the product name as caption.
  ''' </summary>
  Public Sub Document_InsertTextFrame()

    Try
      Dim frame As TXTextControl.TextFrame = textControl1.TextFrames.GetItem()

      Dim frameSize As System.Drawing.Size = New Size(2268, 2268)
      Dim newFrame As New TXTextControl.TextFrame(frameSize)

      textControl1.TextFrames.Add(newFrame, TXTextControl.HorizontalAlignment.Left, -1, TXTextControl.TextFrameInsertionMode.DisplaceText)

    Catch ex As Exception

      MessageBox.Show(ex.Message, Me.ProductName)

    End Try

  End Sub


  ''' <summary>
  ''' Sets the selection's font family from mFontInfo and its size from mFontInfo.Dpi before
  ''' inserting, so the checkbox text mFontInfo.Label is drawn in that font. The field cannot be
  ''' edited as text and is toggled through textControl1_TextFieldClicked.
  ''' </summary>
  Public Sub Document_InsertCheckbox()

    'from current seelction!!!!!
    'create field in infos

    With textControl1.Selection
      .FontName = mFontInfo.FamilyName
    End With

    With textControl1.Selection
      .FontSize = mFontInfo.Dpi
    End With

    Dim cb As New TXTextControl.DocumentServer.Fields.FormCheckBox
    With cb
      .Text = mFontInfo.Label
      .Enabled = True
      .ApplicationField.Editable = False
    End With

    cb.ApplicationField.DoubledInputPosition = True
    textControl1.ApplicationFields.Add(cb.ApplicationField)

  End Sub


  ''' <summary>
  ''' Dispatches on the clicked field. Checkbox fields toggle. Text fields are then checked by name:
  ''' comment-style names open FormEingabe, and the signature name opens FormSign. Any other text
  ''' field is looked up in xmlDocument by its ID, and the node's label element picks an editor
  ''' dialog. The two TypeName checks are separate If blocks, not ElseIf.
  ''' </summary>
  Private Sub textControl1_TextFieldClicked(ByVal sender As System.Object, ByVal e As TXTextControl.TextFieldEventArgs)

    Dim formField As TXTextControl.ApplicationField = TryCast(e.TextField, TXTextControl.ApplicationField)
    If Not formField Is Nothing Then

      If formField.TypeName = "TXClasses.Components.FormatComponents.FormCheckBox" Then
        Dim cb As New TXTextControl.DocumentServer.Fields.FormCheckBox(formField)
        If cb.Enabled = True Then
          ' Toggling also changes the displayed character: unchecked shows mFontInfo.Label and
          ' checked shows mFontInfo.SourceFile. Disabled checkboxes are left alone.
          If cb.Checked = True Then
            cb.Checked = False
            cb.Text = mFontInfo.Label
          Else
            cb.Checked = True
            cb.Text = mFontInfo.SourceFile
          End If
        End If
      End If

      '2014-08-27 assign different actions on the formfields
      '--------------------------------
      'Bemerkung, 1-zeiliges eingabe-feld von allen!
      '--------------------------------
      If formField.TypeName = "TXClasses.Components.FormatComponents.FormTextField" Then

        Dim ff As New TXTextControl.DocumentServer.Fields.FormText(formField)

        ' AndAlso binds tighter than OrElse. The test therefore reads: the name equals resource
        ' 17455 (ignoring case), or it starts with resource 19127 and ends with resource 19147.
        ' GetBemerkungText builds names with the same prefix and suffix.
        If String.Compare(ff.Name, ResourceStrings.LookupString(17455), True) = 0 OrElse ff.Name.StartsWith(ResourceStrings.LookupString(19127)) AndAlso ff.Name.EndsWith(ResourceStrings.LookupString(19147)) Then

          Dim eingabeForm As FormEingabe = New FormEingabe()

          ' The dialog starts empty while the field still shows either of two placeholder texts.
          ' Otherwise it starts with the field text, minus every occurrence of resource 19841.
          If String.Compare(ff.Text.Trim, ResourceStrings.LookupString(17455), True) = 0 Then
            eingabeForm.EingabeText = ""
          Else
            If ff.Text = ResourceStrings.LookupString(19145) Then
              eingabeForm.EingabeText = ""
            Else
              eingabeForm.EingabeText = ff.Text.Replace(ResourceStrings.LookupString(19841), "")
            End If
          End If

          If eingabeForm.ShowDialog(Me) = DialogResult.OK Then
            ' A blank or whitespace-only entry leaves the field as it was, so this dialog cannot
            ' empty a field.
            If eingabeForm.EingabeText.Trim <> "" Then
              ff.Text = eingabeForm.EingabeText
            End If

          End If

          eingabeForm.Dispose()

        ElseIf String.Compare(ff.Name, ResourceStrings.LookupString(17436), True) = 0 Then

          Dim sign As New FormSign
          ' Places the signing form along the bottom edge of the primary screen's working area, at
          ' the left border.
          sign.Top = Screen.PrimaryScreen.WorkingArea.Bottom - sign.Height
          sign.Left = 0
          sign.Caption = "Bitte mit Stift unterzeichnen! [Legen Sie den Stift zwischendurch aus der Hand]"
          sign.SignedBy = "Unterzeichnet von:"

          Dim iniFile As New Ini.IniFile()
          iniFile.Text = Me.infoData
          ' Both names come from infoData parsed as INI text: one section, two keys, empty
          ' defaults. If infoData is empty, the signer becomes ", ".
          Dim patientNachname As String = iniFile.ReadString(ResourceStrings.LookupString(19177), ResourceStrings.LookupString(19169), "")
          Dim patientVorname As String = iniFile.ReadString(ResourceStrings.LookupString(19177), ResourceStrings.LookupString(19190), "")

          ' A help text on the field replaces the names from infoData as the signer.
          If ff.HelpText <> "" Then
            sign.inkSecureSignature1.Signer = ff.HelpText
          Else
            sign.inkSecureSignature1.Signer = patientNachname & ", " & patientVorname
          End If


          sign.ShowDialog()
          ' No print bitmap means nothing was signed. The field stays in place and nothing is
          ' recorded.
          If sign.mPrintBitmap Is Nothing Then
            sign.Dispose()
            Exit Sub
          End If

          ' The field's location and start are read before it is removed, because the image is
          ' placed where the field was.
          Dim fieldLocation As System.Drawing.Point = formField.Bounds.Location
          Dim Start As Integer = formField.Start - 1

          Me.textControl1.ApplicationFields.Remove(formField)

          ' The image cannot be resized or moved, is shown at half size and is stored with its
          ' data. MoveWithText anchors it at the field's former location and start position.
          Dim ti As New TXTextControl.Image(sign.mPrintBitmap)
          ti.Sizeable = False
          ti.Moveable = False

          'kleiner machen
          ti.HorizontalScaling = 50
          ti.VerticalScaling = 50 '50 <--- half size!

          ti.SaveMode = TXTextControl.ImageSaveMode.SaveAsData

          textControl1.Images.Add(ti, fieldLocation, Start, TXTextControl.ImageInsertionMode.MoveWithText)
          ' The value is recorded before OnSignature runs, so a callback that reads signatures
          ' already sees it. The form is disposed only after the callback returns.
          Me.signatures.Add(sign.inkSecureSignature1.Value)

          textControl1.Selection.Text = ""

          If OnSignature IsNot Nothing Then
            OnSignature.Invoke(sign.inkSecureSignature1.Value, sign.mPrintBitmap)
          End If
          sign.Dispose()

        Else
          ' Any other text field: its ID is matched against the ID child of each description node.
          ' Nodes without an ID child are skipped, and a non-numeric ID makes Convert.ToInt32
          ' throw.
          Dim currentId As Integer = e.TextField.ID
          Dim elements As System.Xml.XmlElement = xmlDocument(ResourceStrings.LookupString(18957))

          For Each xnode As System.Xml.XmlElement In elements.ChildNodes
            Dim elemId As System.Xml.XmlElement = xnode(ResourceStrings.LookupString(18948))
            If elemId Is Nothing Then
              Continue For
            End If

            'Convert string to int32:
            Dim xid As Integer = Convert.ToInt32(elemId.InnerText)

            If currentId = xid Then
              Dim labelElement As System.Xml.XmlElement = xnode(ResourceStrings.LookupString(18971))
              Dim spalteElement As System.Xml.XmlElement = xnode(ResourceStrings.LookupString(18961))
              Dim helptextElement As System.Xml.XmlElement = xnode(ResourceStrings.LookupString(18980))
              Dim valuesElement As System.Xml.XmlElement = xnode(ResourceStrings.LookupString(19005))

              ' The values element and its attribute from resource 18992 must exist, or reading
              ' InnerText here throws.
              Dim dataNotify As String = valuesElement.Attributes(ResourceStrings.LookupString(18992)).InnerText
              ' True when the values element's attribute from resource 19013 equals the marker
              ' from resource 19032. That is the same marker written into a node's state attribute
              ' after an edit.
              Dim dataSetDefaultValue As Boolean = (valuesElement.GetAttribute(ResourceStrings.LookupString(19013)) = ResourceStrings.LookupString(19032))

              Dim captionText As String = ""

              If spalteElement IsNot Nothing Then
                captionText = spalteElement.InnerText
              End If

              ' The label text picks the editor: FormListe, FormText, FormPlzOrt, FormGender,
              ' FormRecall, FormDatum or FormDrawing. Each handled branch ends with Exit For. A
              ' node whose label matches none of them is passed over and the scan goes on.
              If labelElement.InnerText = ResourceStrings.LookupString(19029) Then
                Dim fl As New FormListe
                fl.Caption = captionText
                fl.listBox1.Items.Clear()
                ' Each child of the values element becomes a list item holding its text and its
                ' index attribute.
                For Each vn As System.Xml.XmlElement In valuesElement.ChildNodes
                  Dim value As String = vn.InnerText
                  Dim index As String = vn.GetAttribute(ResourceStrings.LookupString(19053))
                  Dim li As New FormListe.ListBoxItem(value, index)
                  fl.listBox1.Items.Add(li)
                Next

                'set current value
                fl.Text = spalteElement.InnerText

                ' A state attribute (resource 19047) that is empty or equals the marker from
                ' resource 19067 counts as the first-time case; any other value counts as already
                ' edited. With the default flag set, the item whose Index equals the node's index
                ' attribute is selected in both cases. Without it, the first-time case searches
                ' for the values element's text and the edited case for the field's current text.
                If xnode.GetAttribute(ResourceStrings.LookupString(19047)) = "" OrElse xnode.GetAttribute(ResourceStrings.LookupString(19047)) = ResourceStrings.LookupString(19067) Then
                  'if at start, use default value?
                  If dataSetDefaultValue Then
                    'search index only!
                    Dim defidx As String = xnode.GetAttribute(ResourceStrings.LookupString(19053))
                    For idx As Integer = 0 To fl.listBox1.Items.Count - 1
                      If CType(fl.listBox1.Items(idx), FormListe.ListBoxItem).Index = defidx Then
                        fl.listBox1.SelectedIndex = idx
                        Exit For
                      End If
                    Next
                  Else
                    'search inner text!
                    Dim selText As Integer = fl.listBox1.Items.IndexOf(valuesElement.InnerText)
                    If selText >= 0 Then
                      fl.listBox1.SelectedIndex = selText
                    End If
                  End If

                Else
                  If dataSetDefaultValue Then
                    'search index only!
                    Dim defidx As String = xnode.GetAttribute(ResourceStrings.LookupString(19053))
                    For idx As Integer = 0 To fl.listBox1.Items.Count - 1
                      If CType(fl.listBox1.Items(idx), FormListe.ListBoxItem).Index = defidx Then
                        fl.listBox1.SelectedIndex = idx
                        Exit For
                      End If
                    Next


                  Else
                    'search inner text!
                    Dim selText As Integer = fl.listBox1.Items.IndexOf(e.TextField.Text)
                    If selText >= 0 Then
                      fl.listBox1.SelectedIndex = selText
                    End If
                  End If
                End If

                ' On OK the field shows the chosen item's text. The node records the edited state
                ' and the chosen index, which the default-flag path uses for preselection next
                ' time.
                If fl.ShowDialog() = DialogResult.OK Then
                  Dim li As FormListe.ListBoxItem = CType(fl.listBox1.SelectedItem, FormListe.ListBoxItem)
                  Dim fieldText As New TXTextControl.DocumentServer.Fields.FormText(formField)
                  fieldText.Text = (li).Text

                  If xnode IsNot Nothing Then
                    'ungeändert?
                    xnode.Attributes(ResourceStrings.LookupString(19047)).InnerText = ResourceStrings.LookupString(19032)
                    xnode.SetAttribute(ResourceStrings.LookupString(19053), (li).Index)
                  End If

                End If

                fl.Dispose()
                Exit For


              ElseIf labelElement.InnerText = ResourceStrings.LookupString(19061) Then
                Dim f As New FormText
                f.Caption = captionText
                ' Only the first child of the values element is read (Exit For). In the first-time
                ' case it supplies the start text; otherwise the field's current text does. With
                ' no children, the text box keeps its initial text.
                For Each vn As System.Xml.XmlNode In valuesElement.ChildNodes
                  If xnode.GetAttribute(ResourceStrings.LookupString(19047)) = "" OrElse xnode.GetAttribute(ResourceStrings.LookupString(19047)) = ResourceStrings.LookupString(19067) Then
                    f.textBox1.Text = vn.InnerText
                  Else
                    f.textBox1.Text = e.TextField.Text
                  End If
                  Exit For
                Next

                f.Text = spalteElement.InnerText

                ' On OK the entered text goes into the field and also replaces the values
                ' element's content, since setting InnerText discards its child elements.
                If f.ShowDialog() = DialogResult.OK Then
                  Dim fieldText As New TXTextControl.DocumentServer.Fields.FormText(formField)
                  fieldText.Text = f.textBox1.Text

                  If xnode IsNot Nothing Then
                    'ungeändert?
                    xnode.Attributes(ResourceStrings.LookupString(19047)).InnerText = ResourceStrings.LookupString(19032)
                  End If
                  If valuesElement IsNot Nothing Then
                    valuesElement.InnerText = f.textBox1.Text
                  End If

                End If

                f.Dispose()
                Exit For

              ElseIf labelElement.InnerText = ResourceStrings.LookupString(19341) Then
                ' Same flow as the text branch, with FormPlzOrt.PlzOrt as the value.
                Dim p As New FormPlzOrt
                p.Caption = captionText
                For Each vn As System.Xml.XmlNode In valuesElement.ChildNodes
                  If xnode.GetAttribute(ResourceStrings.LookupString(19047)) = "" OrElse xnode.GetAttribute(ResourceStrings.LookupString(19047)) = ResourceStrings.LookupString(19067) Then
                    p.PlzOrt = vn.InnerText
                  Else
                    p.PlzOrt = e.TextField.Text
                  End If
                  Exit For
                Next

                p.Text = spalteElement.InnerText

                If p.ShowDialog() = DialogResult.OK Then
                  Dim fieldText As New TXTextControl.DocumentServer.Fields.FormText(formField)
                  fieldText.Text = p.PlzOrt

                  If xnode IsNot Nothing Then
                    'ungeändert?
                    xnode.Attributes(ResourceStrings.LookupString(19047)).InnerText = ResourceStrings.LookupString(19032)
                  End If
                  If valuesElement IsNot Nothing Then
                    valuesElement.InnerText = p.PlzOrt
                  End If

                End If

                p.Dispose()
                Exit For

              ElseIf labelElement.InnerText = ResourceStrings.LookupString(19331) Then
                Dim g As New FormGender

                g.Caption = captionText
                ' The loop body runs at most once, and only when the values element has a child.
                ' The start value is the values element's text in the first-time case, or the
                ' node's attribute from resource 19353 once edited.
                For Each vn As System.Xml.XmlElement In valuesElement.ChildNodes
                  If xnode.Attributes(ResourceStrings.LookupString(19047)).InnerText = "" OrElse xnode.Attributes(ResourceStrings.LookupString(19047)).InnerText = ResourceStrings.LookupString(19067) Then
                    g.Value = valuesElement.InnerText
                  Else
                    g.Value = xnode.GetAttribute(ResourceStrings.LookupString(19353))
                  End If
                  Exit For
                Next

                g.Text = spalteElement.InnerText

                If g.ShowDialog() = DialogResult.OK Then
                  Dim fieldText As New TXTextControl.DocumentServer.Fields.FormText(formField)

                  ' Strips the prefix from resource 19347 plus one more character at the front,
                  ' and one character at the end. With a 3-character prefix and a 10-character
                  ' value, Substring(4, 5) keeps characters 4 to 8. A value shorter than the
                  ' prefix length plus 2 throws. The full value is stored in the node's attribute.
                  fieldText.Text = g.Value.Substring(ResourceStrings.LookupString(19347).Length + 1, g.Value.Length - 2 - ResourceStrings.LookupString(19347).Length)

                  If xnode IsNot Nothing Then
                    'ungeändert?
                    xnode.Attributes(ResourceStrings.LookupString(19047)).InnerText = ResourceStrings.LookupString(19032)
                    xnode.SetAttribute(ResourceStrings.LookupString(19353), g.Value)
                  End If
                End If

                g.Dispose()
                Exit For

              ElseIf labelElement.InnerText = ResourceStrings.LookupString(19371) Then

                Dim r As New FormRecall

                r.Caption = captionText
                For Each vn As System.Xml.XmlElement In valuesElement.ChildNodes
                  If xnode.Attributes(ResourceStrings.LookupString(19047)).InnerText = "" OrElse xnode.Attributes(ResourceStrings.LookupString(19047)).InnerText = ResourceStrings.LookupString(19067) Then
                    r.Value = valuesElement.InnerText
                  Else
                    r.Value = xnode.GetAttribute(ResourceStrings.LookupString(19353))
                  End If
                  Exit For
                Next

                r.Text = spalteElement.InnerText

                If r.ShowDialog = DialogResult.OK Then
                  Dim fieldText As New TXTextControl.DocumentServer.Fields.FormText(formField)
                  ' Same stripping as in the gender branch, with the prefix from resource 19361.
                  fieldText.Text = r.Value.Substring(ResourceStrings.LookupString(19361).Length + 1, r.Value.Length - 2 - ResourceStrings.LookupString(19361).Length)

                  If xnode IsNot Nothing Then
                    'ungeändert?
                    xnode.Attributes(ResourceStrings.LookupString(19047)).InnerText = ResourceStrings.LookupString(19032)
                    xnode.SetAttribute(ResourceStrings.LookupString(19353), r.Value)
                  End If
                End If

                r.Dispose()
                Exit For

              ElseIf labelElement.InnerText = ResourceStrings.LookupString(19385) Then
                Dim d As New FormDatum

                d.Caption = captionText
                For Each vn As System.Xml.XmlElement In valuesElement.ChildNodes
                  If xnode.Attributes(ResourceStrings.LookupString(19047)).InnerText = "" OrElse xnode.Attributes(ResourceStrings.LookupString(19047)).InnerText = ResourceStrings.LookupString(19067) Then

                    ' The stored value is stripped like the gender value, using the prefix from
                    ' resource 19377, then split at the first "#". The trimmed text after it is
                    ' parsed as the date: for a 12-character tag with "#" at index 5, the date
                    ' text is Substring(6, 6), its last six characters. Convert.ToDateTime follows
                    ' the current culture and throws on text it cannot parse.
                    Dim dateTag As String = valuesElement.InnerText.Substring(ResourceStrings.LookupString(19377).Length + 1, valuesElement.InnerText.Length - 2 - ResourceStrings.LookupString(19377).Length)

                    Dim dateDesc As String = dateTag.Substring(1, dateTag.IndexOf("#")).Trim()
                    Dim dateDatum As String = dateTag.Substring(dateTag.IndexOf("#") + 1, dateTag.Length - dateTag.IndexOf("#") - 1).Trim()

                    d.Datum = System.Convert.ToDateTime(dateDatum)

                  Else
                    ' Once edited, the date comes from the node's attribute from resource 19353,
                    ' which is written in the short date format below.
                    d.Datum = System.Convert.ToDateTime(xnode.GetAttribute(ResourceStrings.LookupString(19353)))
                  End If
                  Exit For
                Next

                d.Text = spalteElement.InnerText

                If d.ShowDialog() = DialogResult.OK Then
                  Dim fieldText As New TXTextControl.DocumentServer.Fields.FormText(formField)
                  ' The current culture's short date string goes both into the field and into the
                  ' node's attribute, which the edited-case path above parses back under the same
                  ' culture.
                  fieldText.Text = d.Datum.ToShortDateString()

                  If xnode IsNot Nothing Then
                    'ungeändert?
                    xnode.Attributes(ResourceStrings.LookupString(19047)).InnerText = ResourceStrings.LookupString(19032)
                    xnode.SetAttribute(ResourceStrings.LookupString(19353), d.Datum.ToShortDateString())
                  End If
                End If

                d.Dispose()
                Exit For
                '- - - - - -
              ElseIf labelElement.InnerText = ResourceStrings.LookupString(19398) Then
                '- - - - - -
                Dim d As New FormDrawing

                d.Caption = captionText
                ' The values element holds a Base64-encoded image. Invalid Base64 or image data is
                ' reported, and the dialog still opens without a background.
                If valuesElement.InnerText <> "" Then
                  Try
                    'set image now: from value based on textmessage!
                    Dim bytes() As Byte = Convert.FromBase64String(valuesElement.InnerText)
                    Dim stream As New System.IO.MemoryStream(bytes)

                    Dim streamBmp As New System.Drawing.Bitmap(stream)
                    ' A copy, as GDI+ needs the stream for the whole life of a bitmap read from it.
                    Dim bmp As New System.Drawing.Bitmap(streamBmp)
                    streamBmp.Dispose()
                    stream.Dispose()

                    ' The decoded copy is stored under the field's ID before the dialog opens.
                    bmpDrafts(formField.ID) = bmp

                    d.BackgroundImage = bmp

                  Catch ex As Exception
                    MessageBox.Show(ex.Message, System.Windows.Forms.Application.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)

                  End Try

                End If

                d.Text = spalteElement.InnerText

                If d.ShowDialog() = DialogResult.OK Then
                  With d

                    'einfügen an dieser position, altes ersetzen!
                    'ersetzen: formfield.ID!

                    bmpDrafts(formField.ID) = d.GetCompleteImage

                    ' The finished drawing replaces the stored bitmap and is inserted as a
                    ' character into the main text at the field's start minus one. The image takes
                    ' the field's ID, which links it to both the description node and the
                    ' bmpDrafts entry for textControl1_ImageClicked. The field itself stays in the
                    ' document with its text emptied.
                    Dim ima As New TXTextControl.Image(CType(bmpDrafts(formField.ID), Drawing.Bitmap))
                    ima.InsertionMode = TXTextControl.ImageInsertionMode.AsCharacter
                    ima.ID = formField.ID
                    Dim emp As New TXTextControl.DocumentServer.Fields.FormText(formField)
                    emp.Text = ""

                    Dim InsertPos As Integer = formField.Start - 1

                    Dim tpMain As TXTextControl.MainText = textControl1.TextParts.GetMainText()
                    tpMain.Images.Add(ima, InsertPos)

                    If xnode IsNot Nothing Then
                      'ungeändert?
                      xnode.Attributes(ResourceStrings.LookupString(19047)).InnerText = ResourceStrings.LookupString(19032)
                    End If

                  End With
                End If

                d.Dispose()
                Exit For

              End If

            End If

          Next
        End If
      End If

    End If
  End Sub

  ''' <summary>
  ''' FormUmbruch receives the text control itself and works on it; the dialog result is not used
  ''' here.
  ''' </summary>
  Public Sub Document_InsertManuellPagechange()
    Dim frm As New FormUmbruch

    With frm

      .tx = textControl1

      If .ShowDialog() = DialogResult.OK Then
      End If

    End With
  End Sub

#End Region

#Region "Format"

#Region "Character"

  Public Sub Document_FormatZeichen()
    If textControl1.FontDialog() = DialogResult.OK Then
      ' NOTHING
    End If
  End Sub

#End Region

#Region "Paragraph"

  Public Sub Document_FormatFormatierungUndEinzuege()
    If textControl1.ParagraphFormatDialog() = DialogResult.OK Then
      ' NOTHING
    End If
  End Sub

  Public Sub Document_FormatTabulatoren()
    If textControl1.TabDialog() = DialogResult.OK Then
      ' NOTHING
    End If
  End Sub

#End Region

#Region "Bulletsand Numbering"

  Public Sub Document_FormatEigenschaften()
    If textControl1.ListFormatDialog() = DialogResult.OK Then
      ' NOTHING
    End If
  End Sub

  ''' <summary>
  ''' Moves the selection one list level deeper and one hanging indent to the right. Level 1 with
  ''' left indent 360 and hanging indent 360 becomes level 2 with left indent 720.
  ''' Document_FormatAusrücken reverses this step.
  ''' </summary>
  Public Sub Document_FormatEinruecken()

    With textControl1.Selection.ListFormat

      .Level = .Level + 1
      textControl1.Selection.ListFormat.LeftIndent += textControl1.Selection.ListFormat.HangingIndent

    End With

  End Sub

  Public Sub Document_FormatAusrücken()

    ' Level 1 is the lowest level. At level 2 or deeper the level drops by one and the left indent
    ' shrinks by one hanging indent, so level 2 at 720 with hanging indent 360 returns to level 1
    ' at 360.
    If textControl1.Selection.ListFormat.Level >= 2 Then
      With textControl1.Selection.ListFormat
        .Level = .Level - 1
      End With

      textControl1.Selection.ListFormat.LeftIndent -= textControl1.Selection.ListFormat.HangingIndent
    End If

  End Sub

  ''' <summary>
  ''' The list type is set to Numbered before the number format, here and in the four similar
  ''' methods below.
  ''' </summary>
  Public Sub Document_Format123()
    With textControl1.Selection.ListFormat
      .Type = TXTextControl.ListType.Numbered
      textControl1.Selection.ListFormat.NumberFormat = TXTextControl.NumberFormat.ArabicNumbers
    End With
  End Sub

  Public Sub Document_FormatABC()
    With textControl1.Selection.ListFormat
      .Type = TXTextControl.ListType.Numbered
      textControl1.Selection.ListFormat.NumberFormat = TXTextControl.NumberFormat.CapitalLetters
    End With
  End Sub

  Public Sub Document_FormatABC2()
    With textControl1.Selection.ListFormat
      .Type = TXTextControl.ListType.Numbered
      textControl1.Selection.ListFormat.NumberFormat = TXTextControl.NumberFormat.Letters
    End With
  End Sub

  Public Sub Document_FormatI_II_III()
    With textControl1.Selection.ListFormat
      .Type = TXTextControl.ListType.Numbered
      textControl1.Selection.ListFormat.NumberFormat = TXTextControl.NumberFormat.CapitalRomanNumbers
    End With
  End Sub

  Public Sub Document_FormatI_II_III2()
    With textControl1.Selection.ListFormat
      .Type = TXTextControl.ListType.Numbered
      textControl1.Selection.ListFormat.NumberFormat = TXTextControl.NumberFormat.RomanNumbers
    End With
  End Sub

  Public Sub Document_FormatBullets()
    textControl1.Selection.ListFormat.Type = TXTextControl.ListType.Bulleted
  End Sub

#End Region

#Region "Borders and Shading"

  Public Sub Document_FormatRahmen()

    ' Exceptions from the dialog are shown in a message box instead of propagating; the columns
    ' and header/footer methods below do the same.
    Try
      If textControl1.SectionFormatDialog(3) = DialogResult.OK Then
        ' NOTHING 
      End If
    Catch ex As Exception
      MessageBox.Show(ex.Message)
    End Try

  End Sub

#End Region

#Region "Columns"

  Public Sub Document_FormatSpalten()

    Try
      If textControl1.SectionFormatDialog(2) = DialogResult.OK Then
        ' NOTHING 
      End If
    Catch ex As Exception
      MessageBox.Show(ex.Message)
    End Try

  End Sub

#End Region

#Region "Header/Footer"

  Public Sub Document_FormatKopfUndFusszeile()

    Try
      If textControl1.SectionFormatDialog(1) = DialogResult.OK Then
        ' NOTHING 
      End If
    Catch ex As Exception
      MessageBox.Show(ex.Message, Me.ProductName)
    End Try

  End Sub

#End Region

#Region "Styles"

  Public Sub Document_FormatVorlage()
    If textControl1.FormattingStylesDialog() = DialogResult.OK Then
      ' NOTHING
    End If
  End Sub

#End Region

#Region "Image"

  Public Sub Document_FormatBild()

    If textControl1.ImageAttributesDialog() = DialogResult.OK Then
      ' NOTHING
    End If

  End Sub

#End Region

#Region "Textframe"

  ''' <summary>
  ''' The empty Catch discards any exception from the dialog without a message.
  ''' </summary>
  Public Sub Document_FormatTextrahmen()
    Try

      If textControl1.TextFrameAttributesDialog() = DialogResult.OK Then
        ' NOTHING
      End If

    Catch
    End Try
  End Sub

#End Region

#Region "TextColor / Document Background"

  Public Sub Document_FormatTextfarbe()

    Dim dlg As New ColorDialog

    ' Each time the dialog opens, the current text color is appended to the shared list while it
    ' holds fewer than 16 entries. The dialog preselects that color, and the selection changes
    ' only on OK.
    If Document_CustomColors.Count < 16 Then
      Document_CustomColors.Add(BGRFromColor(textControl1.Selection.ForeColor))
    End If
    dlg.CustomColors = Document_CustomColors.ToArray()

    dlg.Color = textControl1.Selection.ForeColor

    If dlg.ShowDialog() <> Windows.Forms.DialogResult.OK Then
      Return
    End If

    textControl1.Selection.ForeColor = dlg.Color

  End Sub

  Public Sub Document_FormatTexthintergrundfarbe()

    Dim dlg As New ColorDialog

    ' Same list rules as Document_FormatTextfarbe, here with the selection's text background
    ' color.
    If Document_CustomColors.Count < 16 Then
      Document_CustomColors.Add(BGRFromColor(textControl1.Selection.TextBackColor))
    End If
    dlg.CustomColors = Document_CustomColors.ToArray()

    dlg.Color = textControl1.Selection.TextBackColor

    If dlg.ShowDialog() <> Windows.Forms.DialogResult.OK Then
      Return
    End If

    textControl1.Selection.TextBackColor = dlg.Color

  End Sub

  Public Sub Document_FormatDokumenthintergrundfarbe()

    Dim dlg As New ColorDialog


    ' Same list rules, here with the background color of the whole text control.
    If Document_CustomColors.Count < 16 Then
      Document_CustomColors.Add(BGRFromColor(textControl1.BackColor))
    End If
    dlg.CustomColors = Document_CustomColors.ToArray()

    dlg.Color = textControl1.BackColor

    If dlg.ShowDialog() <> Windows.Forms.DialogResult.OK Then
      Return
    End If

    textControl1.BackColor = dlg.Color

  End Sub

#End Region

#End Region

#Region "Tabelle"

#Region "Einfügen"

  ''' <summary>
  ''' Both numeric values are truncated with Fix and passed as the counts to Tables.Add, TopNumeric
  ''' first. Nothing is added on cancel.
  ''' </summary>
  Public Sub Document_TabelleEinfuegen_Tabelle()

    Dim iT As New FormInsertTable

    If iT.ShowDialog = DialogResult.OK Then
      textControl1.Tables.Add(CInt(Fix(iT.TopNumeric.Value)), CInt(Fix(iT.BottomNumeric.Value)))
    End If

  End Sub
  Public Sub Document_TabelleEinfuegen_SpalteLinks()
    ' Column, row and cell edits act on the table at the input position. Outside a table GetItem()
    ' gives Nothing and the method returns without a change.
    Dim t As TXTextControl.Table = textControl1.Tables.GetItem()
    If t Is Nothing Then
      Exit Sub
    End If
    t.Columns.Add(TXTextControl.TableAddPosition.Before)
  End Sub
  Public Sub Document_TabelleEinfuegen_SpalteRechts()
    Dim t As TXTextControl.Table = textControl1.Tables.GetItem()
    If t Is Nothing Then
      Exit Sub
    End If
    t.Columns.Add(TXTextControl.TableAddPosition.After)
  End Sub
  Public Sub Document_TabelleEinfuegen_ZeileOberhalb()
    Dim t As TXTextControl.Table = textControl1.Tables.GetItem()
    If t Is Nothing Then
      Exit Sub
    End If
    t.Rows.Add(TXTextControl.TableAddPosition.Before, 1)
  End Sub
  Public Sub Document_TabelleEinfuegen_ZeileUnterhalb()
    Dim t As TXTextControl.Table = textControl1.Tables.GetItem()
    If t Is Nothing Then
      Exit Sub
    End If
    t.Rows.Add(TXTextControl.TableAddPosition.After, 1)
  End Sub

#End Region

#Region "Loeschen"

  Public Sub Document_TabelleLoeschen_Tabelle()
    ' Unlike the other table methods, this one does not first check for a table at the input
    ' position.
    textControl1.Tables.Remove()
  End Sub

  Public Sub Document_TabelleLoeschen_Spalte()
    Dim t As TXTextControl.Table = textControl1.Tables.GetItem()
    If t Is Nothing Then
      Exit Sub
    End If
    t.Columns.Remove()
  End Sub

  Public Sub Document_TabelleLoeschen_Zeile()
    Dim t As TXTextControl.Table = textControl1.Tables.GetItem()
    If t Is Nothing Then
      Exit Sub
    End If
    t.Rows.Remove()
  End Sub

  Public Sub Document_TabelleLoeschen_Zelle()
    Dim t As TXTextControl.Table = textControl1.Tables.GetItem()
    If t Is Nothing Then
      Exit Sub
    End If
    t.Cells.Remove()
  End Sub

#End Region

#Region "Auswählen"

  Public Sub Document_TabelleAuswaehlen_Tabelle()
    Dim t As TXTextControl.Table = textControl1.Tables.GetItem()
    ' Selection follows the same guard: outside a table nothing is selected.
    If t Is Nothing = False Then
      t.Select()
    Else
      Exit Sub
    End If
  End Sub

  Public Sub Document_TabelleAuswaehlen_Spalte()
    Dim t As TXTextControl.Table = textControl1.Tables.GetItem()
    If t Is Nothing = False Then
      t.Columns.GetItem().Select()
    Else
      Exit Sub
    End If
  End Sub

  Public Sub Document_TabelleAuswaehlen_Zeile()
    Dim t As TXTextControl.Table = textControl1.Tables.GetItem()
    If t Is Nothing = False Then
      t.Rows.GetItem().Select()
    Else
      Exit Sub
    End If
  End Sub

  Public Sub Document_TabelleAuswaehlen_Zelle()
    Dim t As TXTextControl.Table = textControl1.Tables.GetItem()
    If t Is Nothing = False Then
      t.Cells.GetItem().Select()
    Else
      Exit Sub
    End If
  End Sub

#End Region

#Region "Verbinden oder Trennen"

  Public Sub Document_TabelleZellenVerbinden()
    Dim zt As TXTextControl.Table = textControl1.Tables.GetItem()
    If zt Is Nothing Then
      Exit Sub
    End If
    zt.MergeCells()
  End Sub
  Public Sub Document_TabelleZellenSpalten()
    Dim zt As TXTextControl.Table = textControl1.Tables.GetItem()
    If zt Is Nothing Then
      Exit Sub
    End If
    zt.SplitCells()
  End Sub
  Public Sub Document_TabelleSpalten_Oberhalb()

    Dim zt As TXTextControl.Table = textControl1.Tables.GetItem()
    If zt Is Nothing Then
      Exit Sub
    End If
    zt.Split(TXTextControl.TableAddPosition.Before)

  End Sub
  Public Sub Document_TabelleSpalten_Unterhalb()

    Dim zt As TXTextControl.Table = textControl1.Tables.GetItem()
    If zt Is Nothing Then
      Exit Sub
    End If
    zt.Split(TXTextControl.TableAddPosition.After)

  End Sub
#End Region

  Public Sub Document_TabelleGitter()
    ' Flips the on-screen grid lines for all tables of the control.
    textControl1.Tables.GridLines = Not textControl1.Tables.GridLines
  End Sub

  Public Sub Document_TabelleEigenschaften()
    If textControl1.Tables.GetItem() IsNot Nothing Then
      textControl1.TableFormatDialog()
    End If
  End Sub

#End Region


  ''' <summary>
  ''' Applies the same page unit and page size as Document_New.
  ''' </summary>
  Private Sub ControlTextView_Load(ByVal sender As Object, ByVal e As EventArgs)

    'default p/l
    textControl1.PageUnit = TXTextControl.MeasuringUnit.Centimeter

    'Format page to a4
    textControl1.PageSize = New TXTextControl.PageSize(210, 297)

  End Sub

  ''' <summary>
  ''' Switches to read-and-select, the edit mode the Sign view also sets, without changing
  ''' mViewMode.
  ''' </summary>
  Public Sub DisableEditing()
    textControl1.EditMode = TXTextControl.EditMode.ReadAndSelect
  End Sub

  ''' <summary>
  ''' Accepts 1 through textControl1.Pages; other numbers show "Keine Seite gefunden.". For a valid
  ''' number it walks the pages in enumeration order until page.Number matches. It then puts the
  ''' caret at that page's start and scrolls so the caret sits 2500 units below the top of the view.
  ''' If no page's Number matches, nothing happens.
  ''' </summary>
  Public Sub GotoPage(ByVal Number As Integer)

    If Number > 0 AndAlso Number <= textControl1.Pages Then

      Dim PageEnum = textControl1.GetPages().GetEnumerator()

      ' MoveNext is called once before the loop so that Current is the first page; each pass reads
      ' Current and then advances.
      PageEnum.MoveNext()

      Dim n As Integer = textControl1.GetPages.Count
      Dim a As Integer = 0

      Do While a < n
        Dim page As TXTextControl.Page = CType(PageEnum.Current, TXTextControl.Page)

        If page.Number = Number Then 'Number oder PhysicalNumber(!) auf Papier
          Dim ButtonbarHeight As Integer = Me.mrulerBarHorizontal.Height + Me.mButtonBar.Height
          textControl1.InputPosition = New TXTextControl.InputPosition(page.Start)
          textControl1.ScrollLocation = New Point(textControl1.InputPosition.Location.X, textControl1.InputPosition.Location.Y - 2500)
          Exit Sub
        End If

        PageEnum.MoveNext()
        a += 1

      Loop

    Else
      MessageBox.Show("Keine Seite gefunden.")
    End If

  End Sub


  ''' <summary>
  ''' Forwards to OnPageChanged when it is assigned. Unlike ControlTextView_Changed, it does not
  ''' touch the dirty flag.
  ''' </summary>
  Private Sub ControlTextView_PageChanged(ByVal sender As Object, ByVal e As EventArgs)

    If Not OnPageChanged Is Nothing Then
      OnPageChanged.Invoke(sender, e)
    End If

  End Sub

  Private Sub ControlTextView_VScroll(sender As Object, e As EventArgs)

    If Not OnVScroll Is Nothing Then
      OnVScroll.Invoke(sender, e)
    End If

  End Sub

  ''' <summary>
  ''' Replaces the entry with resource text 19214 under the "Markierung" submenu with a new one that
  ''' uses the first image of mImageList and AddImageClick as its click handler. The new entry is
  ''' added at the end of the submenu, so it moves to last place. Only the first "Markierung" item
  ''' is handled; if the image is Nothing, the original entry stays.
  ''' </summary>
  Private Sub ControlTextView_ContextMenuPopup(sender As Object, e As TXTextControl.TextContextMenuEventArgs)

    Dim menuStrip As System.Windows.Forms.ContextMenuStrip = e.TextContextMenu

    Dim i As Integer = 0
    While i < menuStrip.Items.Count
      If menuStrip.Items(i).Text = "Markierung" Then
        Dim iMarks As Integer = -1
        Dim im As Integer = 0
        While im < TryCast(menuStrip.Items(i), System.Windows.Forms.ToolStripMenuItem).DropDownItems.Count
          If TryCast(menuStrip.Items(i), System.Windows.Forms.ToolStripMenuItem).DropDownItems(im).Text = ResourceStrings.LookupString(19214) Then
            iMarks = im
            Exit While
          End If
          im = im + 1
        End While

        If iMarks > -1 Then
          Dim ima As Drawing.Image = mImageList.Images(0)

          If Not ima Is Nothing Then
            TryCast(menuStrip.Items(i), System.Windows.Forms.ToolStripMenuItem).DropDownItems.RemoveAt(iMarks)
            TryCast(menuStrip.Items(i), System.Windows.Forms.ToolStripMenuItem).DropDownItems.Add(ResourceStrings.LookupString(19214), ima, AddressOf AddImageClick)
          End If

          Return
        End If
      End If
      i += 1
    End While

  End Sub


  ''' <summary>
  ''' Same image insertion and cell fitting as Document_InsertImage, but without remembering folder
  ''' or filter. Errors are shown rather than returned.
  ''' </summary>
  Private Sub AddImageClick(ByVal sender As Object, ByVal e As EventArgs)

    Dim DialogOpenImage As New OpenFileDialog

    With DialogOpenImage

      .Filter = "Bilder (*.tif;*.bmp;*.gif;*.dib;*.ico;*.jpg)|*.tif;*.bmp;*.gif;*.dib;*.ico;*.jpg"
      .FilterIndex = 0
      .RestoreDirectory = True

      If .ShowDialog = DialogResult.OK Then

        Dim img As Drawing.Image = Drawing.Image.FromFile(DialogOpenImage.FileName)
        Dim txImage As TXTextControl.Image = New TXTextControl.Image(img)
        With txImage
          .SaveMode = TXTextControl.ImageSaveMode.SaveAsData
        End With


        'resize the image.
        Try

          Dim tbl As TXTextControl.Table = textControl1.Tables.GetItem()

          If tbl IsNot Nothing Then
            Dim tblCell As TXTextControl.TableCell = tbl.Cells.GetItem()
            If tblCell IsNot Nothing Then
              'Set alignment
              tblCell.CellFormat.VerticalAlignment = TXTextControl.VerticalAlignment.Top
              Dim ScaleRatio As Single = GraphicsHelper.TwipsToPixelsX(textControl1, tblCell.Width) / img.Width
              'reduce image size
              txImage.HorizontalScaling = CInt(Fix(ScaleRatio * 100))
              txImage.VerticalScaling = CInt(Fix(ScaleRatio * 100))

              txImage.Alignment = TXTextControl.HorizontalAlignment.Center
            End If
          End If

          textControl1.Images.Add(txImage, TXTextControl.HorizontalAlignment.Left, -1, TXTextControl.ImageInsertionMode.AboveTheText)


        Catch ex As Exception

          MessageBox.Show(ex.Message, System.Windows.Forms.Application.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)

        End Try


      End If

    End With


  End Sub


  ''' <summary>
  ''' Inserts every dropped file as an image. If a table is found at the paragraph start or one
  ''' position before it, the image is fitted to the cell width and placed inline. Otherwise it
  ''' floats above the text, offset from the paragraph start toward the drop point.
  ''' </summary>
  Private Sub textControl1_DragDrop(sender As Object, e As DragEventArgs)


    ' Only file drops are handled; other dropped data is ignored.
    If e.Data.GetData(DataFormats.FileDrop) Is Nothing Then


      Return

    End If

    ' The Try covers the whole loop, so a file that fails stops every file after it.
    Try

      Dim fileNames() As String = CType(e.Data.GetData(DataFormats.FileDrop), String())

      'get current bounds of mouse-location
      Dim dropLocation As Point = textControl1.PointToClient(System.Windows.Forms.Cursor.Position)
      'position of insert
      Dim pgph As TXTextControl.Paragraph = textControl1.Paragraphs.GetItem(dropLocation)
      'width:= width/height of char at 
      Dim charA As TXTextControl.TextChar = textControl1.TextChars(pgph.Start)
      ' Without a character at either point an empty rectangle is used, so its coordinates count
      ' as 0.
      Dim onePointA As Rectangle = If(charA Is Nothing, New Rectangle(), charA.Bounds)
      'position behind
      Dim charB As TXTextControl.TextChar = textControl1.TextChars.GetItem(dropLocation, True)
      ' The offset is the drop character's position relative to the paragraph's first character,
      ' moved right by one character width. First character at (100, 400) and drop character at
      ' (340, 400) with width 20 give (260, 0).
      Dim onePointB As Rectangle = If(charB Is Nothing, New Rectangle(), charB.Bounds)
      'shift location to the right!
      Dim pointX As New Point(onePointB.Left - onePointA.Left + onePointB.Width, onePointB.Top - onePointA.Top)

      For Each filePath As String In fileNames

        Dim moveLeftImage As New TXTextControl.Image

        moveLeftImage.FileName = filePath
        moveLeftImage.SaveMode = TXTextControl.ImageSaveMode.SaveAsData

        ' The caret is moved to the paragraph start so Tables.GetItem() reports the table there;
        ' if there is none, one position earlier is tried.
        textControl1.InputPosition = New TXTextControl.InputPosition(pgph.Start)

        Dim tbl As TXTextControl.Table = textControl1.Tables.GetItem()

        If tbl Is Nothing Then
          textControl1.InputPosition = New TXTextControl.InputPosition(pgph.Start - 1)
          tbl = textControl1.Tables.GetItem()
        End If

        If tbl IsNot Nothing Then

          ' The file is opened here only to read its width; the document image itself is loaded
          ' through FileName.
          Using img As Drawing.Image = Drawing.Image.FromFile(filePath)

            Dim tblCell As TXTextControl.TableCell = tbl.Cells.GetItem()

            If tblCell IsNot Nothing Then
              'Set alignment
              tblCell.CellFormat.VerticalAlignment = TXTextControl.VerticalAlignment.Top

              Dim ScaleRatio As Single = GraphicsHelper.TwipsToPixelsX(textControl1, tblCell.Width) / img.Width
              'reduce image size

              moveLeftImage.HorizontalScaling = CInt(Fix(ScaleRatio * 100))
              moveLeftImage.VerticalScaling = CInt(Fix(ScaleRatio * 100))

              moveLeftImage.Alignment = TXTextControl.HorizontalAlignment.Center
              moveLeftImage.Alignment = TXTextControl.HorizontalAlignment.Center

              ' Placed inline at the paragraph start minus one; Continue For skips the floating
              ' placement below.
              textControl1.Images.Add(moveLeftImage, pgph.Start - 1)
              Continue For

            End If
          End Using
        End If

        ' Floating placement above the text, at pointX relative to the paragraph start.
        textControl1.Images.Add(moveLeftImage, pointX, pgph.Start, TXTextControl.ImageInsertionMode.AboveTheText)
      Next

    Catch ex As Exception

      MessageBox.Show(ex.Message, Me.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)

    End Try

  End Sub

  ''' <summary>
  ''' DragEnter accepts any data, DragOver shows the drop effect for file drops, and DragDrop
  ''' ignores everything else.
  ''' </summary>
  Private Sub textControl1_DragEnter(sender As Object, e As DragEventArgs)
    e.Effect = DragDropEffects.All
  End Sub

  Private Sub textControl1_DragOver(sender As Object, e As DragEventArgs)

    If e.Data.GetDataPresent(DataFormats.FileDrop, False) Then

      e.Effect = DragDropEffects.All

    End If

  End Sub

  Private Sub textControl1_Resize(sender As System.Object, e As System.EventArgs)

    ' Zoom follows the width in steps of 10 percent per full 100 pixels. A width of 906 gives 9 *
    ' 10 = 90 percent, and a width under 200 gives 10.
    Me.textControl1.ZoomFactor = Math.Max(1, Me.textControl1.Width \ 100) * 10

  End Sub

  ''' <summary>
  ''' Collects the names of checked checkbox fields in the order ApplicationFields enumerates them,
  ''' skipping blank names.
  ''' </summary>
  Public Function GetCheckboxText() As String()

    Dim findlist As New Generic.List(Of String)


    For Each tf As TXTextControl.ApplicationField In textControl1.ApplicationFields

      Dim isCheckBox As Boolean = (tf.TypeName = "TXClasses.Components.FormatComponents.FormCheckBox")

      If isCheckBox Then

        Dim cb As New TXTextControl.DocumentServer.Fields.FormCheckBox(tf)

        Dim isChecked As Boolean = cb.Checked

        If isChecked Then

          Dim checknameNotEmpty As Boolean = cb.Name.Trim <> ""
          If checknameNotEmpty Then
            findlist.Add(cb.Name)

          End If

        End If

      End If
    Next

    Return findlist.ToArray()
  End Function

  ''' <summary>
  ''' For every field named exactly "Bemerkung", each description node with a numeric ID equal to
  ''' the field's ID adds "column: value" when its trimmed value text is not blank. Unlike the click
  ''' handler, non-numeric IDs are skipped through TryParse. Two fields with the same ID each add
  ''' the node's entry.
  ''' </summary>
  Public Function GetAnamneseText() As String()
    Dim findlist As New Generic.List(Of String)

    Dim elements As System.Xml.XmlElement = xmlDocument(ResourceStrings.LookupString(18957))

    For Each tf As TXTextControl.ApplicationField In textControl1.ApplicationFields

      Dim isBemerkung As Boolean = (tf.Name = "Bemerkung")

      If isBemerkung Then

        For Each xnode As System.Xml.XmlElement In elements.ChildNodes
          Dim elemId As System.Xml.XmlElement = xnode(ResourceStrings.LookupString(18948))
          If elemId Is Nothing Then
            Continue For
          End If

          Dim xid As Integer = -1
          Dim isNumber As Boolean = Integer.TryParse(elemId.InnerText, xid)
          If isNumber Then
            'IT NEEDS TO BE A NUMBER
            'FIND appropriate id:
            Dim isCurrentElement As Boolean = (tf.ID = xid)

            If isCurrentElement Then

              Dim labelElement As System.Xml.XmlElement = xnode(ResourceStrings.LookupString(18971))
              Dim spalteElement As System.Xml.XmlElement = xnode(ResourceStrings.LookupString(18961))
              Dim helptextElement As System.Xml.XmlElement = xnode(ResourceStrings.LookupString(18980))
              Dim valuesElement As System.Xml.XmlElement = xnode(ResourceStrings.LookupString(19005))

              Dim dataNotify As String = valuesElement.Attributes(ResourceStrings.LookupString(18992)).InnerText

              Dim dataSetDefaultValue As Boolean = (valuesElement.GetAttribute(ResourceStrings.LookupString(19013)) = ResourceStrings.LookupString(19032))

              Dim dataNameNotEmpty As Boolean = valuesElement.InnerText.Trim() <> ""

              If dataNameNotEmpty Then

                findlist.Add(spalteElement.InnerText + ": " + valuesElement.InnerText.Trim())
              End If

            End If

          End If


        Next


      End If

    Next

    Return findlist.ToArray()

  End Function

  ''' <summary>
  ''' Resets placeholder-driven text fields. Comment-style names and the resource 17455 name are
  ''' emptied only while they still show the placeholder text, so user entries stay. The field named
  ''' by resource 17436 is emptied in every case. Any error ends the loop with one message.
  ''' </summary>
  Public Sub ClearFormTextApplicationFields()
    'Part 0
    'If the control is existing
    If Me.textControl1 Is Nothing Then Exit Sub
    If textControl1.ApplicationFields Is Nothing Then Exit Sub

    Try

      For Each tf As TXTextControl.ApplicationField In textControl1.ApplicationFields

        'Part 2
        'Check if the current form field is a TextField
        If tf.TypeName = "TXClasses.Components.FormatComponents.FormTextField" Then

          Dim ff As New TXTextControl.DocumentServer.Fields.FormText(tf)

          If ff.Name.StartsWith(ResourceStrings.LookupString(19127)) AndAlso ff.Name.EndsWith(ResourceStrings.LookupString(19147)) Then
            'Part 3
            Dim eingabeForm As FormEingabe = New FormEingabe()
            If (String.Compare(ff.Text.Trim, ResourceStrings.LookupString(17455), True) = 0) Then
              'Part 4
              'Clear the Text value
              tf.Text = ""
            End If
          ElseIf String.Compare(ff.Name, ResourceStrings.LookupString(17455), True) = 0 Then

            Dim eingabeForm As FormEingabe = New FormEingabe()

            If (String.Compare(ff.Text.Trim, ResourceStrings.LookupString(17455), True) = 0) Then

              'Part 4
              'Clear the Text value
              tf.Text = ""

            End If


          ElseIf String.Compare(ff.Name, ResourceStrings.LookupString(17436), True) = 0 Then
            ff.Text = ""

          End If

        End If


      Next


    Catch ex As Exception

      MessageBox.Show(ex.Message, "Form Text Application Fields Error", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)

    End Try


  End Sub


  ''' <summary>
  ''' Wraps Name in the same prefix and suffix that the click handler uses for comment fields. It
  ''' returns the text of the first non-checkbox field whose trimmed name equals the result
  ''' (case-sensitive), or "" when none matches.
  ''' </summary>
  Public Function GetBemerkungText(Name As String) As String

    Name = ResourceStrings.LookupString(19127) + Name + ResourceStrings.LookupString(19147)
    Dim result As String = ""

    For Each tf As TXTextControl.ApplicationField In textControl1.ApplicationFields


      Dim isNotCheckBox As Boolean = (tf.TypeName <> "TXClasses.Components.FormatComponents.FormCheckBox")

      If isNotCheckBox Then

        Dim ff As New TXTextControl.DocumentServer.Fields.FormText(tf)

        Dim isCurrentName As Boolean = (ff.Name.Trim() = Name)

        If isCurrentName Then
          'return FIRST found text only!!!!

          'given by user/patient:
          result = ff.Text

          Return result


        End If

      End If
    Next

    Return result


  End Function


  ''' <summary>
  ''' Handles clicks on drawing images. The image ID is matched against the description nodes; if
  ''' the matching node's label is the drawing label, FormDrawing opens on a copy of the bitmap
  ''' stored for that ID. Clicks on other images find no drawing node and change nothing.
  ''' </summary>
  Private Sub textControl1_ImageClicked(ByVal sender As Object, ByVal e As TXTextControl.ImageEventArgs)

    'id des bildes holen
    'aus bms suchen, ob formtextzeichnung
    Dim id As Integer = e.Image.ID
    Dim elements As System.Xml.XmlElement = xmlDocument(ResourceStrings.LookupString(18957))

    For Each xnode As System.Xml.XmlElement In elements.ChildNodes
      Dim elemId As System.Xml.XmlElement = xnode(ResourceStrings.LookupString(18948))
      If elemId Is Nothing Then
        Continue For
      End If
      'Convert string to int32:
      Dim xid As Integer = Convert.ToInt32(elemId.InnerText)

      If id = xid Then
        Dim labelElement As System.Xml.XmlElement = xnode(ResourceStrings.LookupString(18971))
        Dim spalteElement As System.Xml.XmlElement = xnode(ResourceStrings.LookupString(18961))
        Dim helptextElement As System.Xml.XmlElement = xnode(ResourceStrings.LookupString(18980))
        Dim valuesElement As System.Xml.XmlElement = xnode(ResourceStrings.LookupString(19005))

        Dim dataNotify As String = valuesElement.Attributes(ResourceStrings.LookupString(18992)).InnerText

        Dim dataSetDefaultValue As Boolean = (valuesElement.GetAttribute(ResourceStrings.LookupString(19013)) = ResourceStrings.LookupString(19032))

        If labelElement.InnerText = ResourceStrings.LookupString(19398) Then

          Dim d As New FormDrawing ' aus alter id. weil manuell verschoben kann ID verschwinden!!!
          ' An ID without a stored bitmap reads as Nothing from the Hashtable, and the drawing
          ' dialog then starts blank.
          Dim bmp As Drawing.Bitmap = CType(bmpDrafts(e.Image.ID), Drawing.Bitmap)
          If bmp IsNot Nothing Then
            ' A clone, so the dialog works on its own copy while bmpDrafts keeps the original
            ' until OK.
            d.BackgroundImage = CType(bmp.Clone(), Image)
          End If

          d.Text = spalteElement.InnerText

          If d.ShowDialog() = DialogResult.OK Then
            Dim newBmp As Drawing.Bitmap = d.GetCompleteImage

            ' The replacement copies ID, alignment, scaling and text distances and is stored under
            ' the same ID. It is inserted at the old image's text position after the old image is
            ' removed, so later clicks still find it. Update repaints right away.
            Dim newImage As New TXTextControl.Image(newBmp)
            newImage.ID = e.Image.ID
            newImage.Alignment = e.Image.Alignment
            newImage.HorizontalScaling = e.Image.HorizontalScaling
            newImage.TextDistances = e.Image.TextDistances
            newImage.VerticalScaling = e.Image.VerticalScaling
            bmpDrafts(e.Image.ID) = newBmp

            Dim iIndex As Integer = e.Image.TextPosition
            'altes löschen
            textControl1.TextParts.GetMainText().Images.Remove(e.Image)
            'neues einfügen
            textControl1.TextParts.GetMainText().Images.Add(newImage, iIndex)
            textControl1.Update()

            If xnode IsNot Nothing Then
              'ungeändert?
              xnode.Attributes(ResourceStrings.LookupString(19047)).InnerText = ResourceStrings.LookupString(19032)
            End If

          End If

          d.Dispose()


          Exit For
        End If
      End If
    Next

  End Sub


  Private Sub textControl1_MouseDown(sender As Object, e As MouseEventArgs)
  End Sub


#Region "Kiosk-Mode between fields"

  ''' <summary>
  ''' One saved section per marked area, in the order FindText found them, stored in the internal
  ''' Unicode format. btnWeiter_Click and btnZurück_Click write edits back into the slot shown, and
  ''' BuildDocument joins all slots.
  ''' </summary>
  Private mTextArea As New Generic.List(Of Byte())
  ''' <summary>
  ''' -1 means no section is shown yet; otherwise this is the slot currently loaded into the
  ''' control.
  ''' </summary>
  Private mCurrentIndexOfTextSelectionList As Integer = -1
  ''' <summary>
  ''' Set by CheckForKiosk once marked sections are found.
  ''' </summary>
  Public kioskMode As Boolean = False

  ''' <summary>
  ''' Collects the marked sections, clears the control and shows the first section through
  ''' btnWeiter_Click. With the index at -1, that handler skips its save step and loads slot 0.
  ''' Without markers the document stays as it was and kioskMode is not set.
  ''' </summary>
  Public Sub CheckForKiosk()

    mCurrentIndexOfTextSelectionList = -1
    'Markierung
    Dim amountTextButtons As Integer = Me.FindText("$PRG_SAA##", "$_PRG_SAA##", mTextArea)

    If mTextArea.Count > 0 Then

      Me.textControl1.SelectAll()
      Me.textControl1.Clear()

      'try to set the first one ready
      btnWeiter_Click(Nothing, Nothing)

      mPnlFirmaSink.Visible = True

    Else
      Exit Sub
    End If

    kioskMode = True

  End Sub

  ''' <summary>
  ''' Searches main text and text frames from TextParts, then each header/footer's frames and text.
  ''' It adds one saved selection per pair of start and end markers, matching case. The list is
  ''' cleared first, and the return value equals the number of entries added. A start marker with no
  ''' later end marker ends the search in that text part.
  ''' </summary>
  Public Function FindText(ByVal findText_start As String, ByVal findText_end As String, ByRef list As Generic.List(Of Byte())) As Integer

    Dim count As Integer = 0 'Number of matches
    list.Clear()


    For Each textPart As Object In Me.textControl1.TextParts

      Dim tp As TXTextControl.MainText = TryCast(textPart, TXTextControl.MainText)
      If tp IsNot Nothing Then

        'Return the index and length, if found; return -1 if not found
        Dim start As Integer = tp.Find(findText_start, 0, TXTextControl.FindOptions.MatchCase)

        While start <> -1
          Dim startMarkerLength = findText_start.Length()
          Dim pos As Integer = start + startMarkerLength
          ' Length of the current selection after Find, that is the start marker, so the end
          ' marker is searched for after it.
          Dim len_str As Integer = tp.Selection.Length

          start = tp.Find(findText_end, start + len_str, TXTextControl.FindOptions.MatchCase)
          Dim found As Boolean = (start <> -1)

          If found Then
            'select everything within this text.
            tp.Selection.Start = pos
            ' With pos 20 and the end marker at 50, the length is 50 - 20 = 30, so the end
            ' marker is not saved either. Main-text sections therefore lose both markers when the
            ' document is rebuilt.
            tp.Selection.Length = start - pos

            Dim selectionData As Byte() = Nothing
            tp.Selection.Save(selectionData, TXTextControl.BinaryStreamType.InternalUnicodeFormat)


            list.Add(selectionData)
            count += 1


          Else
            'nothing found at end
            Exit While
          End If

          ' The next start marker is searched from one past the end marker's position.
          start = tp.Find(findText_start, start + 1, TXTextControl.FindOptions.MatchCase)

        End While
      End If


      Dim frameText As TXTextControl.TextFrame = TryCast(textPart, TXTextControl.TextFrame)
      If frameText IsNot Nothing Then

        Dim start As Integer = frameText.Find(findText_start, 0, TXTextControl.FindOptions.MatchCase)

        While start <> -1
          ' In frames and headers/footers the selection starts at the start marker, with length
          ' start - pos + 1. A start marker at 10 and an end marker at 40 give positions 10 to 40,
          ' length 31. The start marker and the end marker's first character are saved with the
          ' section.
          Dim pos As Integer = start
          Dim len_str As Integer = frameText.Selection.Length

          start = frameText.Find(findText_end, start + len_str, TXTextControl.FindOptions.MatchCase)
          Dim found As Boolean = (start <> -1)

          If found Then

            'select everything within this 'text.
            frameText.Selection.Start = pos
            frameText.Selection.Length = start - pos + 1

            Dim selectionData As Byte() = Nothing
            frameText.Selection.Save(selectionData, TXTextControl.BinaryStreamType.InternalUnicodeFormat)

            list.Add(selectionData)
            count += 1
          Else
            'nothing found at end
            Exit While
          End If


          start = frameText.Find(findText_start, start + 1, TXTextControl.FindOptions.MatchCase)

        End While
      End If

    Next

    For Each sec As TXTextControl.Section In Me.textControl1.Sections
      For Each hF As TXTextControl.HeaderFooter In sec.HeadersAndFooters
        'check frames first:
        For Each tf As TXTextControl.TextFrame In hF.TextFrames
          If tf IsNot Nothing Then

            Dim start As Integer = tf.Find(findText_start, 0, TXTextControl.FindOptions.MatchCase)

            While start <> -1
              Dim pos As Integer = start
              Dim len_str As Integer = tf.Selection.Length

              start = tf.Find(findText_end, start + len_str, TXTextControl.FindOptions.MatchCase)
              Dim found As Boolean = (start <> -1)

              If found Then

                'select everything within this 'text.
                tf.Selection.Start = pos
                tf.Selection.Length = start - pos + 1

                Dim selectionData As Byte() = Nothing
                tf.Selection.Save(selectionData, TXTextControl.BinaryStreamType.InternalUnicodeFormat)

                list.Add(selectionData)
                count += 1
              Else
                'nothing found at end
                Exit While
              End If


              start = tf.Find(findText_start, start + 1, TXTextControl.FindOptions.MatchCase)

            End While
          End If

        Next

        'than check header/footer text!
        Dim start2 As Integer = hF.Find(findText_start, 0, TXTextControl.FindOptions.MatchCase)

        ' Header/footer text gets the same search as the frames, with start2 as the position
        ' cursor.
        While start2 <> -1
          Dim pos As Integer = start2
          Dim len_str As Integer = hF.Selection.Length

          start2 = hF.Find(findText_end, start2 + len_str, TXTextControl.FindOptions.MatchCase)
          Dim found As Boolean = (start2 <> -1)

          If found Then

            'select everything within this 'text.
            hF.Selection.Start = pos
            hF.Selection.Length = start2 - pos + 1

            Dim selectionData As Byte() = Nothing
            hF.Selection.Save(selectionData, TXTextControl.BinaryStreamType.InternalUnicodeFormat)

            list.Add(selectionData)
            count += 1
          Else
            'nothing found at end
            Exit While
          End If


          start2 = hF.Find(findText_start, start2 + 1, TXTextControl.FindOptions.MatchCase)

        End While
      Next
    Next

    Return count

  End Function

  ''' <summary>
  ''' Saves the control's whole content back into the current slot, then loads the next one. At the
  ''' last slot the index steps back so it stays there. With 3 slots at index 2, the save happens, 3
  ''' is out of range, and the index returns to 2 without reloading.
  ''' </summary>
  Private Sub btnWeiter_Click(ByVal sender As Object, ByVal e As EventArgs)

    If mCurrentIndexOfTextSelectionList >= 0 AndAlso mCurrentIndexOfTextSelectionList < mTextArea.Count Then
      'save selected area
      Dim selection As Byte() = Nothing
      Me.textControl1.SelectAll()
      Me.textControl1.Selection.Save(selection, TXTextControl.BinaryStreamType.InternalUnicodeFormat)
      Me.mTextArea(Me.mCurrentIndexOfTextSelectionList) = selection
    End If

    mCurrentIndexOfTextSelectionList += 1

    If mCurrentIndexOfTextSelectionList < mTextArea.Count Then
      'KIOSK MODE ONLY!
      Dim f As New TXHelperClass(textControl1)
      f.LoadFromMemory(mTextArea(mCurrentIndexOfTextSelectionList), TXTextControl.BinaryStreamType.InternalUnicodeFormat)
      Return
    End If

    mCurrentIndexOfTextSelectionList -= 1

  End Sub

  ''' <summary>
  ''' Mirror of btnWeiter_Click. At slot 0 the content is saved, -1 is out of range, and the index
  ''' returns to 0.
  ''' </summary>
  Private Sub btnZurück_Click(ByVal sender As Object, ByVal e As EventArgs)

    If mCurrentIndexOfTextSelectionList >= 0 AndAlso mCurrentIndexOfTextSelectionList < mTextArea.Count Then
      Dim selection As Byte() = Nothing
      Me.textControl1.SelectAll()
      Me.textControl1.Selection.Save(selection, TXTextControl.BinaryStreamType.InternalUnicodeFormat)
      Me.mTextArea(Me.mCurrentIndexOfTextSelectionList) = selection
    End If

    mCurrentIndexOfTextSelectionList -= 1

    If mCurrentIndexOfTextSelectionList >= 0 Then
      Dim ff As New TXHelperClass(textControl1)
      ff.LoadFromMemory(mTextArea(mCurrentIndexOfTextSelectionList), TXTextControl.BinaryStreamType.InternalUnicodeFormat)
      Return
    End If

    mCurrentIndexOfTextSelectionList += 1

  End Sub

#End Region

#Region "changes due to kiosk-mode, all Items: get and buildDocument"

  ''' <summary>
  ''' The shown section is saved into its slot first, so edits on screen reach the output. Every
  ''' slot is then appended in list order to a temporary ServerTextControl, without new paragraphs
  ''' or inherited layout, and saved in the requested format. If FindText never filled the list, the
  ''' result is an empty document and the control's content is not used.
  ''' </summary>
  Public Sub BuildDocument(<System.Runtime.InteropServices.Out()> ByRef binaryData As Byte(), ByVal binaryStreamType As TXTextControl.BinaryStreamType)

    If mCurrentIndexOfTextSelectionList >= 0 AndAlso mCurrentIndexOfTextSelectionList < mTextArea.Count Then
      Dim selection As Byte() = Nothing
      Me.textControl1.SelectAll()
      Me.textControl1.Selection.Save(selection, TXTextControl.BinaryStreamType.InternalUnicodeFormat)
      Me.mTextArea(Me.mCurrentIndexOfTextSelectionList) = selection
    End If


    Dim tmp As TXTextControl.ServerTextControl = New TXTextControl.ServerTextControl()
    ' Create has to run before the server control accepts Append.
    tmp.Create()

    For idx As Integer = 0 To mTextArea.Count - 1
      tmp.Append(mTextArea(idx), TXTextControl.BinaryStreamType.InternalUnicodeFormat, TXTextControl.AppendSettings.NoNewParagraphNoInheritLayout)
    Next

    tmp.Save(binaryData, binaryStreamType)

    ' Disposed only after Save has filled binaryData.
    tmp.Dispose()

  End Sub

#End Region


  ''' <summary>
  ''' Integer division: a panel 301 pixels wide gives a 150-pixel button.
  ''' </summary>
  Private Sub splitButtonClear_Resize(sender As Object, e As EventArgs)
    Me.mClearButton.Width = mPnlFirmaSink.Width \ 2

  End Sub

#End Region


End Class

End Namespace
