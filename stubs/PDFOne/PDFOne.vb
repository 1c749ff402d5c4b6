' Stand-in for the commercial PDF library (namespace Gnostice.PDFOne): only the members FormDocument and
' FormDocumentPDF use, working over PDFsharp 6.2.4 (load, document info, hidden stamp annotations, a digital
' signature from a .pfx file, AES-256 encryption with permissions, save to bytes). Not the real product.
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.Annotations
Imports PdfSharp.Pdf.IO
Imports PdfSharp.Pdf.Signatures

Namespace Gnostice.PDFOne

    Public Class PDFDocument
        Inherits System.ComponentModel.Component

        Private doc As PdfSharp.Pdf.PdfDocument
        Private signature As PDFSignature

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The license key is ignored here, unlike the real library, which takes its license key in
        ''' this constructor.
        ''' </summary>
        Public Sub New(licenseKey As String)
        End Sub

        Public Property ApplyFormAppearances As Boolean
        Public Property AutoPaginate As Boolean
        ''' <summary>
        ''' CompressionLevel and Version are only kept here, and Save never reads them, so the
        ''' file's compression and PDF version are whatever PDFsharp writes; the real library writes
        ''' the file according to these settings.
        ''' </summary>
        Public Property CompressionLevel As Integer
        Public Property CurrentPageNo As Integer
        Public Property DocInfo As New PDFDocInfo
        Public Property Email As PDFEmail
        ''' <summary>
        ''' EmailAfterSave, OpenAfterCreate and PrintAfterCreate are only kept in this stub: Save
        ''' sends, opens and prints nothing, unlike the real library, which acts on them after
        ''' saving or creating.
        ''' </summary>
        Public Property EmailAfterSave As Boolean
        Public Property ExpandAllBookmarks As Boolean
        Public Property ExpandBookmarksToLevel As Integer
        Public Property MeasurementUnit As Integer
        Public Property OpenAfterCreate As Boolean
        Public Property PageLayout As Integer
        Public Property PageMode As PDFPageMode
        Public Property Preferences As Preferences
        Public Property PrintAfterCreate As Boolean
        Public Property Security As New PDFSecurity
        Public Property Version As PDFVersion
        Public Property ViewerPreferences As PDFViewerPreferences

        Public Sub Load(data As Byte())
            doc = PdfReader.Open(New MemoryStream(data), PdfDocumentOpenMode.Modify)
            DocInfo.Title = doc.Info.Title
            DocInfo.Author = doc.Info.Author
            DocInfo.Subject = doc.Info.Subject
            DocInfo.Creator = doc.Info.Creator
        End Sub

        ' The stamp goes on the first page, with an empty rectangle in its corner.
        Public Sub AddAnnot(annot As PDFStampAnnot)
            Dim stamp As New PdfRubberStampAnnotation(doc)
            stamp.Contents = annot.Content
            stamp.Flags = CType(annot.Flag, PdfAnnotationFlags) Or If(annot.Visible, 0, PdfAnnotationFlags.Hidden)
            stamp.Rectangle = New PdfRectangle(New PdfSharp.Drawing.XRect(0, 0, 0, 0))
            doc.Pages(0).Annotations.Add(stamp)
        End Sub

        Public Sub AddSignature(sig As PDFSignature)
            signature = sig
        End Sub

        ' Document info, signature and encryption are written in this one save.
        Public Sub Save(ByRef data As Byte())
            doc.Info.Title = DocInfo.Title
            doc.Info.Author = DocInfo.Author
            doc.Info.Subject = DocInfo.Subject
            doc.Info.Creator = DocInfo.Creator
            If Security.Enabled Then
                doc.SecurityHandler.SetEncryptionToV5()
                Dim s = doc.SecuritySettings
                s.OwnerPassword = Guid.NewGuid().ToString("N")
                Dim p = Security.UserPermissions
                s.PermitExtractContent = p.HasFlag(PDFUserPermissions.CopyContent)
                s.PermitPrint = p.HasFlag(PDFUserPermissions.PrintDocument) OrElse p.HasFlag(PDFUserPermissions.PDF_USER_PERMISSIONS_PRINT_LOW_QUALITY)
                s.PermitFullQualityPrint = p.HasFlag(PDFUserPermissions.PrintDocument)
                s.PermitModifyDocument = False
                s.PermitAnnotations = False
                s.PermitFormsFill = False
                s.PermitAssembleDocument = False
            End If
            If signature IsNot Nothing Then
                DigitalSignatureHandler.ForDocument(doc, New PdfSharpDefaultSigner(signature.Certificate, PdfMessageDigestType.SHA256, Nothing),
                    New DigitalSignatureOptions With {.Reason = signature.Reason, .Location = signature.Location,
                        .ContactInfo = signature.ContactInfo, .PageIndex = signature.Page - 1})
            End If
            Using ms As New MemoryStream
                doc.Save(ms, False)
                data = ms.ToArray()
            End Using
        End Sub

        Public Sub Close()
            If doc IsNot Nothing Then doc.Dispose()
            doc = Nothing
        End Sub
    End Class

    Public Class PDFDocInfo
        Public Property Title As String
        Public Property Author As String
        Public Property Subject As String
        Public Property Creator As String
    End Class

    Public Class PDFStampAnnot
        Public Property Visible As Boolean = True
        Public Property Flag As PDFAnnotFlags
        Public Property Content As String
    End Class

    <Flags>
    Public Enum PDFAnnotFlags
        Hidden = 2
        NoView = 32
        PDF_FLAG_HIDDEN = Hidden
        PDF_FLAG_NOVIEW = NoView
    End Enum

    ' Loads the certificate at once: a missing file or a wrong password throws here.
    Public Class PDFSignature
        Friend ReadOnly Certificate As X509Certificate2
        Friend ReadOnly Reason, Location, ContactInfo As String
        Friend ReadOnly Page As Integer

        Public Sub New(pfxFile As String, password As String, reason As String, location As String, contactInfo As String, page As Integer)
            Certificate = New X509Certificate2(pfxFile, password, X509KeyStorageFlags.Exportable)
            Me.Reason = reason
            Me.Location = location
            Me.ContactInfo = contactInfo
            Me.Page = page
        End Sub
    End Class

    Public Class PDFSecurity
        Public Property Enabled As Boolean
        Public Property Level As PDFEncryptionLevel
        Public Property UserPermissions As PDFUserPermissions
    End Class

    Public Enum PDFEncryptionLevel
        Aes256V5
        PDF_ENCRYPTION_LEVEL_256AES = Aes256V5
    End Enum

    ' PDFsharp has no switch of its own for accessibility extraction; it is left to the reader.
    <Flags>
    Public Enum PDFUserPermissions
        CopyContent = 1
        PrintDocument = 2
        PDF_USER_PERMISSIONS_ACCESSIBILTY = 4
        PDF_USER_PERMISSIONS_PRINT_LOW_QUALITY = 8
    End Enum

    ' Designer settings, kept as set.
    Public Class Preferences
        Public Property RenderingSettings As RenderingSettings
    End Class

    Public Class RenderingSettings
        Public Property AnnotsRenderingRule As ItemsRenderingRule
        Public Property FormfieldsRenderingRule As ItemsRenderingRule
        Public Property Image As ImageSettings
        Public Property ItemsToRender As ItemsToRender
    End Class

    Public Class ImageSettings
        Public Property ColorMode As ColorMode
    End Class

    Public Class PDFEmail
    End Class

    Public Class PDFViewerPreferences
    End Class

    Public Enum PDFPageMode
        UseNone
    End Enum

    Public Enum PDFVersion
        Ver1_5
    End Enum

    Public Enum ItemsRenderingRule
        [Default]
    End Enum

    Public Enum ItemsToRender
        [Default]
    End Enum

    Public Enum ColorMode
        [Default]
    End Enum

End Namespace
