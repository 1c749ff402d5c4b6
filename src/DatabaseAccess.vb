' Keeps one PostgreSQL connection and uses it to record signature rows, and also builds file paths
' for signature output and archiving. Connect opens the shared Connection, and both query methods
' run on it afterwards, so Connect must succeed before AppendUniqueItems or InsertRecord is
' called, and Disconnect ends the session. Connect, AppendUniqueItems and InsertRecord show
' exceptions in a message box and return False instead of throwing. GetOutputPath and
' GetUniqueFilePath only compute paths and create folders, joining strings through
' EnsureTrailingSeparator and TrimCommonPrefix.
Option Strict On

Imports Npgsql
Imports System.IO
Imports System.Text

Friend Class DatabaseAccess

        ''' <summary>
        ''' Every command in this class uses this connection. It stays Nothing until Connect runs,
        ''' and it keeps the object Connect built even when opening that object failed.
        ''' </summary>
        Public Connection As NpgsqlConnection = Nothing

        ''' <summary>
        ''' Returns True only when the connection opened. The user and database names are fixed, so
        ''' only host, port and password vary between calls.
        ''' </summary>
        Public Function Connect(server As String, port As Integer, pwd As String) As Boolean

                Dim dBUser As String = "bellabex"

                Dim dBName As String = "bellabex"

                Try

                        ' Pooling=False makes Close end the physical server connection instead of
                        ' returning it to the Npgsql pool.
                        Connection = New NpgsqlConnection() With {
                                .ConnectionString = "Host=" & server & ";Port=" & port &
                            ";Username=" & dBUser & ";Database=" & dBName & ";Password=" & pwd & ";Pooling=False;"
                        }

                        Connection.Open()
                        Return True

                Catch ex As Exception

                        ' Any failure, such as an unreachable host or a rejected password, is
                        ' shown to the user and turned into a False result.
                        MessageBox.Show(ex.Message, LocalizationStringKey.Error, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return False

                End Try

        End Function

        Public Sub Disconnect()
                ' Connect must have been called first, because Connection starts as Nothing and
                ' Close is called on it without a check.
                Connection.Close()
        End Sub

        ''' <summary>
        ''' Adds each word of name to the signature's signaturename unless the stored text already
        ''' contains it, then writes the result back. Here id_absender is matched against the
        ''' id_signature column.
        ''' </summary>
        Public Function AppendUniqueItems(id_absender As Integer, name As String()) As Boolean

                ' Ids of zero or below are rejected before any query is sent.
                If id_absender <= 0 Then
                        MessageBox.Show(LocalizationStringKey.SignatureWithIDDoesNotExist & " ID:" & id_absender.ToString & LocalizationStringKey.TheValueCouldNotBeExtractedFromTheDatabase, LocalizationStringKey.Hint, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return False
                End If

                ' Stays empty when no row has this id or its name is NULL. Items are then appended
                ' to an empty string, so the result starts with a space, e.g. {"A"} gives " A".
                Dim OldName As String = ""

                Try

                        Dim sSQL As String = "select signaturename from signature where id_signature = " & id_absender.ToString

                        Dim DBcmnd As New NpgsqlCommand(sSQL, Connection)
                        Dim DBrdr As NpgsqlDataReader = DBcmnd.ExecuteReader()

                        If DBrdr.Read Then

                                If Not DBrdr.IsDBNull(0) Then
                                        OldName = DBrdr.GetString(0)
                                End If

                        End If

                        ' The reader must be closed before the update below, since Npgsql allows
                        ' only one open reader per connection.
                        DBrdr.Close()

                Catch ex As Exception
                        MessageBox.Show(ex.Message, LocalizationStringKey.Error, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return False
                End Try

                '' Änderung in Signatur vornehmen
                For Each itm As String In name
                        ' The test is a case-insensitive substring search, so an item is skipped
                        ' when it appears anywhere inside the current text. With "Alpha Beta", the
                        ' items {"beta", "Gamma", " "} give "Alpha Beta Gamma", and "Alp" would be
                        ' skipped too.
                        If OldName.IndexOf(itm, StringComparison.CurrentCultureIgnoreCase) < 0 Then ' nur hinzufügen, wenn noch nicht vorhanden
                                ' Blank items are dropped, but other items are appended untrimmed,
                                ' each after one space. Later items are checked against the text
                                ' that already includes earlier appends, so a word repeated inside
                                ' name is added once.
                                If itm.Trim <> "" Then OldName &= " " & itm
                        End If
                Next

                Try
                        Dim sBuilder As New StringBuilder
                        sBuilder.AppendLine("update  signature set signaturename = @signaturename")
                        sBuilder.AppendLine("where   id_signature = " & id_absender.ToString)

                        Dim cmnd As New NpgsqlCommand(sBuilder.ToString, Connection)
                        ' Parameters
                        cmnd.Parameters.Clear()
                        ' The name goes in as a parameter, so quotes and other special characters
                        ' in it need no escaping.
                        cmnd.Parameters.AddWithValue("@signaturename", OldName)

                        cmnd.ExecuteNonQuery()

                        ' True is returned even when no row matched the id, since the affected-row
                        ' count is not checked.
                        Return True

                Catch ex As Exception
                        MessageBox.Show(ex.Message, LocalizationStringKey.DatabaseError, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return False
                End Try

        End Function

        ''' <summary>
        ''' Raises the version of the rows belonging to id_absender and stores FullFileName on them.
        ''' It then inserts a new row for the same id with that version and with the given validity
        ''' dates, name and description, and returns False on any failure.
        ''' </summary>
        Public Function InsertRecord(id_absender As Integer, FullFileName As String, DateFrom As DateTime, DateTo As DateTime, SignatureName As String, Description As String) As Boolean

                If id_absender <= 0 Then
                        MessageBox.Show(LocalizationStringKey.SignatureWithIDDoesNotExist & " ID:" & id_absender.ToString & LocalizationStringKey.TheValueCouldNotBeExtractedFromTheDatabase, LocalizationStringKey.Hint, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return False
                End If

                Dim newVersionOfFile As Integer = 0

                Try
                        ' The query has no filter or ordering, so the version comes from whichever
                        ' row the server returns first. An empty table leaves newVersionOfFile at
                        ' 0.
                        Dim sSQL As String = "select version from signature"
                        Dim DBcmnd As New NpgsqlCommand(sSQL, Connection)
                        Dim DBrdr As NpgsqlDataReader = DBcmnd.ExecuteReader()

                        If DBrdr.Read Then

                                If Not DBrdr.IsDBNull(0) Then
                                        newVersionOfFile = DBrdr.GetInt32(0)
                                End If
                                ' A NULL version counts as 0, so the new version is at least 1
                                ' whenever a row was read; e.g. a stored 4 becomes 5.
                                newVersionOfFile += 1

                        End If

                        DBrdr.Close()

                        Dim sBuilder As New StringBuilder
                        sBuilder.AppendLine("update  signature")
                        ' Before the new row is added, the existing rows of this id get the new
                        ' version and FullFileName, are unblocked, and have transfernr reset to 0.
                        sBuilder.AppendLine("set     version = @version, filename = @filename, transferblocked = @transferblocked, transfernr = @transfernr")
                        sBuilder.AppendLine("where   id_absender = @id_absender")

                        DBcmnd = New NpgsqlCommand(sBuilder.ToString, Connection)
                        ' Parameters
                        DBcmnd.Parameters.Clear()
                        DBcmnd.Parameters.AddWithValue("@version", newVersionOfFile)
                        DBcmnd.Parameters.AddWithValue("@filename", FullFileName)
                        DBcmnd.Parameters.AddWithValue("@transferblocked", False)
                        DBcmnd.Parameters.AddWithValue("@transfernr", 0)
                        DBcmnd.Parameters.AddWithValue("@id_absender", id_absender)

                        DBcmnd.ExecuteNonQuery()

                Catch ex As Exception
                        newVersionOfFile = 0
                        MessageBox.Show(ex.Message, LocalizationStringKey.Error, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return False
                End Try

                ' Reached only when the table had no rows. The update above has already run, but
                ' no row is inserted.
                If newVersionOfFile <= 0 Then
                        Return False
                End If

                Try
                        Dim sBuilder As New StringBuilder
                        ' The new row carries the same version as the updated rows, an empty
                        ' filename and transferblocked True. Each column not supplied by the
                        ' caller gets a fixed placeholder such as 0, "" or "-".
                        sBuilder.AppendLine("insert into signature (")
                        sBuilder.AppendLine("id_absender, validfrom, validto, signaturename, signaturebeschreibung, ")
                        sBuilder.AppendLine("docinterfacename, docinterfacedescription, docinterfaceifskz, signatureregion, ")
                        sBuilder.AppendLine("signaturebusinesskind, docinterfacedocumentdate, docinterfacebusinessid, id_projekt, signaturegroesse, ")
                        sBuilder.AppendLine("signaturekind, version, filename, filesize, fileformat, pagecount, ")
                        sBuilder.AppendLine("deleted, transferblocked, transfernr, status, id_parent, sortorder, ")
                        sBuilder.AppendLine("comment, foldername, creator) ")
                        sBuilder.AppendLine("values (@id_absender, @validfrom, @validto, @signaturename, @signaturebeschreibung, ")
                        sBuilder.AppendLine("@docinterfacename, @docinterfacedescription, @docinterfaceifskz, @signatureregion, ")
                        sBuilder.AppendLine("@signaturebusinesskind, @docinterfacedocumentdate, @docinterfacebusinessid, @id_projekt, @signaturegroesse, ")
                        sBuilder.AppendLine("@signaturekind, @version, @filename, @filesize, @fileformat, @pagecount, ")
                        sBuilder.AppendLine("@deleted, @transferblocked, @transfernr, @status, @id_parent, @sortorder, @comment, @foldername, @creator)")

                        Dim cmnd As New NpgsqlCommand(sBuilder.ToString, Connection)
                        ' Parameters
                        cmnd.Parameters.Clear()
                        cmnd.Parameters.AddWithValue("@id_absender", id_absender)
                        cmnd.Parameters.AddWithValue("@validfrom", DateFrom)
                        cmnd.Parameters.AddWithValue("@validto", DateTo)
                        cmnd.Parameters.AddWithValue("@signaturename", SignatureName)
                        cmnd.Parameters.AddWithValue("@signaturebeschreibung", Description)
                        cmnd.Parameters.AddWithValue("@docinterfacename", "")
                        cmnd.Parameters.AddWithValue("@docinterfacedescription", "")
                        cmnd.Parameters.AddWithValue("@docinterfaceifskz", "")
                        cmnd.Parameters.AddWithValue("@signatureregion", "")
                        cmnd.Parameters.AddWithValue("@signaturebusinesskind", 0)
                        cmnd.Parameters.AddWithValue("@docinterfacedocumentdate", "-")
                        cmnd.Parameters.AddWithValue("@docinterfacebusinessid", 0)
                        cmnd.Parameters.AddWithValue("@id_projekt", 0)
                        cmnd.Parameters.AddWithValue("@signaturegroesse", 0)
                        cmnd.Parameters.AddWithValue("@signaturekind", 0)
                        cmnd.Parameters.AddWithValue("@version", newVersionOfFile)
                        cmnd.Parameters.AddWithValue("@filename", "")
                        cmnd.Parameters.AddWithValue("@filesize", 0)
                        cmnd.Parameters.AddWithValue("@fileformat", "-")
                        cmnd.Parameters.AddWithValue("@pagecount", 0)
                        cmnd.Parameters.AddWithValue("@deleted", False)
                        cmnd.Parameters.AddWithValue("@transferblocked", True)
                        cmnd.Parameters.AddWithValue("@transfernr", 0)
                        cmnd.Parameters.AddWithValue("@status", "0")
                        cmnd.Parameters.AddWithValue("@id_parent", 0)
                        cmnd.Parameters.AddWithValue("@sortorder", 0)
                        cmnd.Parameters.AddWithValue("@comment", "")
                        cmnd.Parameters.AddWithValue("@foldername", "")
                        cmnd.Parameters.AddWithValue("@creator", "-")

                        ' The update and this insert do not share a transaction, so a failure here
                        ' leaves the earlier update in place.
                        cmnd.ExecuteNonQuery()

                        Return True

                Catch ex As Exception
                        MessageBox.Show(ex.Message, LocalizationStringKey.DatabaseError, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return False
                End Try

        End Function

        ''' <summary>
        ''' Builds a time-stamped file name in an Output folder under the OutputPath set in
        ''' SignatureServer.ini next to the executable. Returns True with TargetFile and Info
        ''' filled, otherwise False with both set to empty strings.
        ''' </summary>
        Public Function GetOutputPath(id_absender As Integer, SourceFile As String, ByRef TargetFile As String, ByRef Info As String) As Boolean

                Dim iniFileName As String = Path.GetDirectoryName(Application.ExecutablePath) & "\SignatureServer.ini"

                If File.Exists(iniFileName) Then
                        Dim settings As New Ini.IniFile(iniFileName)
                        ' A missing key yields "", which fails the Directory.Exists check below,
                        ' so the configured folder must already exist.
                        Dim folder As String = settings.ReadString("Settings", "OutputPath", "")
                        If Directory.Exists(folder) Then
                                folder = EnsureTrailingSeparator(folder) & "Output\"
                                ' CreateDirectory returns the folder's DirectoryInfo even when the
                                ' folder already exists, and on failure it throws rather than
                                ' returning Nothing. Such exceptions are not caught here.
                                If Directory.CreateDirectory(folder) IsNot Nothing Then
                                        ' The name keeps only the source extension: for id 12 and
                                        ' C:\in\a.pdf it is Signature_12_<yyyyMMdd_HHmmss>.pdf. A
                                        ' source without an extension gives a name without one.
                                        TargetFile = "Signature_" & id_absender.ToString & "_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & Path.GetExtension(SourceFile)
                                        ' Info is built before the folder is prepended, so it
                                        ' shows only bare file names, e.g. Datei a.pdf ->
                                        ' Signature_12_<stamp>.pdf.
                                        Info = "Datei " & Path.GetFileName(SourceFile) & " -> " & TargetFile
                                        TargetFile = folder & TargetFile
                                        Return True
                                End If
                        End If
                End If

                TargetFile = ""
                Info = ""
                Return False

        End Function

        ''' <summary>
        ''' Decides where a document with this id lives under basePath\Archiv\&lt;id&gt;\. It
        ''' returns either the source path itself with its path relative to that folder, or a new
        ''' time-stamped name in the Dokumente subfolder, which is created. Returns False with empty
        ''' outputs when basePath does not exist.
        ''' </summary>
        Public Function GetUniqueFilePath(basePath As String, id As Integer, SourceFile As String, ByRef TargetFile As String, ByRef RelativePath As String, keepSourceFile As Boolean) As Boolean

                Dim subFolder As String = "Archiv"

                If Directory.Exists(basePath) Then
                        If keepSourceFile Then
                                ' Cuts the archive folder prefix off SourceFile by length, so
                                ' SourceFile is expected to lie under that folder. E.g. basePath
                                ' D:\Data, id 3 and D:\Data\Archiv\3\Dokumente\x.pdf give
                                ' Dokumente\x.pdf.
                                Dim relative As String = TrimCommonPrefix(EnsureTrailingSeparator(basePath) & EnsureTrailingSeparator(subFolder) & id.ToString & "\", SourceFile)
                                If relative <> "" Then
                                        TargetFile = SourceFile
                                        ' This branch prefixes .\ while the new-file branch below
                                        ' does not, e.g. .\Dokumente\x.pdf versus
                                        ' Dokumente\x_<stamp>.pdf.
                                        RelativePath = ".\" & relative
                                        Return True
                                End If
                        Else
                                basePath = EnsureTrailingSeparator(basePath) & EnsureTrailingSeparator(subFolder) & id.ToString & "\Dokumente\"
                                If Directory.CreateDirectory(basePath) IsNot Nothing Then
                                        Dim name As String = Path.GetFileName(SourceFile)
                                        Dim dotPos As Integer = name.LastIndexOf(".")
                                        ' The stamp goes before the last dot, so x.pdf becomes
                                        ' x_<yyyyMMddHHmmss>.pdf, and a name without a dot, such
                                        ' as scan, gets the stamp plus .pdf. The stamp resolves to
                                        ' the second, so two calls within one second for the same
                                        ' file give the same target.
                                        If dotPos > -1 Then name = name.Insert(dotPos, "_" & DateTime.Now.ToString("yyyyMMddHHmmss")) Else name = name & "_" & DateTime.Now.ToString("yyyyMMddHHmmss") & ".pdf"
                                        TargetFile = basePath & name
                                        RelativePath = "Dokumente\" & name
                                        Return True
                                End If
                        End If
                End If

                TargetFile = ""
                RelativePath = ""
                Return False

        End Function

        ''' <summary>
        ''' Appends a backslash unless the last character already is one. An empty string stays
        ''' empty, because LastIndexOf returns -1, which equals Length - 1.
        ''' </summary>
        Public Function EnsureTrailingSeparator(folder As String) As String

                If Not (folder.LastIndexOf("\") = folder.Length - 1) Then
                        folder &= "\"
                End If

                Return folder

        End Function

        ''' <summary>
        ''' Returns the longer string with as many leading characters removed as the shorter one
        ''' has, without comparing the characters themselves. E.g. lengths 17 and 32 leave the last
        ''' 15 characters of the longer string, and equal lengths return first unchanged.
        ''' </summary>
        Public Function TrimCommonPrefix(first As String, second As String) As String

                If first.Length < second.Length Then
                        Return second.Remove(0, first.Length)
                ElseIf first.Length > second.Length Then
                        Return first.Remove(0, second.Length)
                End If

                Return first

        End Function

End Class
