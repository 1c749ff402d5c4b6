#Region "Imports"

Imports System.IO
Imports System.Text

#End Region


Namespace Ini

#Region "INIFile"

	''' <summary>
	''' Implements the handling of ini-files
	''' </summary>
	Public Class IniFile
		''' <summary>
		''' Holds the Sections with its identifiers and its values
		''' </summary>
		Private sectionList As ArrayList = New ArrayList()

		''' <summary>
		''' The filename of the ini-file
		''' </summary>
		Public FileName As String = ""

		''' <summary>
		''' Constructs an IniFile object
		''' </summary>
		Public Sub New()

		End Sub

		''' <summary>
		''' Constructs an IniFile object and loads a file
		''' </summary>
		''' <param name="sFileName">Filename and path of the ini-file</param>
		Public Sub New(ByVal sFileName As String)
			' The result of LoadFromFile is ignored. A missing file yields an empty object that
			' still keeps FileName.
			Me.FileName = sFileName
			Me.LoadFromFile(Me.FileName)
		End Sub

		''' <summary>
		''' Sets a value in the internal structure
		''' </summary>
		''' <param name="sSection">Section</param>
		''' <param name="sIdentifier">Identifier</param>
		''' <param name="sValue">Value</param>
		Private Sub SetValue(ByVal sSection As String, ByVal sIdentifier As String, ByVal sValue As String)
			Dim sect As IniSection = Nothing

			Dim bFound As Boolean = False
			For Each sect In Me.sectionList
				' Section names match case-insensitively under the current culture. The first
				' match gets the value, and a new section is created only when none matches.
				If sect.Section.Equals(sSection, StringComparison.CurrentCultureIgnoreCase) Then
					' Wenn die Sektion bereits vorhanden ist
					bFound = True
					Exit For
				End If
			Next

			If bFound = True Then
				sect.Set(sIdentifier, sValue)
			Else
				' Neue Sektion
				Dim sectNew As IniSection
				sectNew = New IniSection(sSection)
				sectNew.Set(sIdentifier, sValue)
				Me.sectionList.Add(sectNew)
			End If
		End Sub

		''' <summary>
		''' Reads a value from the internal structure
		''' </summary>
		''' <param name="sSection">Section</param>
		''' <param name="sIdentifier">Identifier</param>
		''' <param name="sValue">ReturnVal (Default- or readed value)</param>
		''' <returns>Returns true on success</returns>
		Private Function GetValue(ByVal sSection As String, ByVal sIdentifier As String, ByRef sValue As String) As Boolean
			Dim sect As IniSection

			For Each sect In Me.sectionList
				If sect.Section.Equals(sSection, StringComparison.CurrentCultureIgnoreCase) Then
					If Not sect.KeyExists(sIdentifier) Then Exit For
					' Wert ermitteln
					sValue = sect.GetValue(sIdentifier)
					Return True
				End If
			Next

			' Wenn sSection und sIdentifier nicht ermittelt wurden
			Return False
		End Function

		''' <summary>
		''' Reads all section names and returns them as an array
		''' </summary>
		''' <returns>All read sections</returns>
		Private Function GetSectionNames() As String()
			' Schauen wieviele Sections vorhanden sind

			Dim names(sectionList.Count - 1) As String
			Dim i As Integer = 0
			Dim sect As IniSection
			For Each sect In Me.sectionList
				names(i) = sect.Section
				i += 1
			Next

			' Werte an den Aufrufer übergeben
			Return names
		End Function

		''' <summary>
		''' Erases the section and its values/identifiers from the Ini-file structure
		''' </summary>
		''' <param name="SectionName">Section to erase</param>
		''' <returns>Returns true on success</returns>
		Public Function EraseSection(ByVal SectionName As String) As Boolean
			Dim i As Integer = 0
			Do While i < sectionList.Count
				If CType(sectionList(i), IniSection).Section.Equals(SectionName, StringComparison.CurrentCultureIgnoreCase) Then
					' Only the first section with a matching name is removed.
					sectionList.RemoveAt(i)
					Return True
				End If
				i += 1
			Loop
			' Konnte nicht gefunden werden
			Return False
		End Function

		''' <summary>
		''' Returns all sections from the current ini-file
		''' </summary>
		''' <param name="Sections">Returns a list of all sections in the ini-file</param>
		Public Sub ReadSections(ByRef Sections As List(Of String))

			' The caller's list is cleared before filling, so its previous contents are lost.
			Sections.Clear()
			For Each sect As IniSection In Me.sectionList
				Sections.Add(sect.Section)
			Next

		End Sub

		Public Function ReadKeys(ByVal Section As String, ByRef Keys As List(Of String)) As Boolean
			' Keys is cleared even when the section is not found, so False comes with an empty
			' list.
			Keys.Clear()

			For Each sect As IniSection In Me.sectionList
				If sect.Section.Equals(Section, StringComparison.CurrentCultureIgnoreCase) Then
					sect.ReadKeys(Keys)
					Return True
				End If
			Next
			Return False
		End Function

		''' <summary>
		''' Reads the identifiers from the specified section
		''' </summary>
		''' <param name="sSection">Section to read out</param>
		''' <returns>An array of all the identifiers</returns>
		Private Function GetIdentifiers(ByVal sSection As String) As String()
			' If the section does not exist, the array is empty.
			Dim lst As List(Of String) = New List(Of String)
			Me.ReadKeys(sSection, lst)
			Return lst.ToArray()
		End Function

		Public Function ReadValues(ByVal Section As String, ByRef Values As List(Of String)) As Boolean
			Values.Clear()

			For Each sect As IniSection In Me.sectionList
				If sect.Section.Equals(Section, StringComparison.CurrentCultureIgnoreCase) Then
					sect.ReadValues(Values)
					Return True
				End If
			Next
			Return False
		End Function

		''' <summary>
		''' Prüft ob eine Key in der aktuellen INI-Datei vorhanden ist
		''' </summary>
		''' <param name="Section">Section zu der die Variable gehört</param>
		''' <param name="Key">Name der Variable</param>
		''' <returns>Gibt true zurück wenn der Key vorhanden ist</returns>
		Public Function KeyExists(ByVal Section As String, ByVal Key As String) As Boolean
			For Each sect As IniSection In Me.sectionList
				If sect.Section.Equals(Section, StringComparison.CurrentCultureIgnoreCase) Then
					Return sect.KeyExists(Key)
				End If
			Next
			Return False
		End Function

		''' <summary>
		''' Löscht einen Key aus der Ini-Datei
		''' </summary>
		''' <param name="Section">Section zu der die Variable gehört</param>
		''' <param name="Key">Name der Variable</param>
		''' <returns>Gibt true zurück wenn das Löschen funktioniert hat</returns>
		Public Function RemoveKey(ByVal Section As String, ByVal Key As String) As Boolean
			For Each sect As IniSection In Me.sectionList
				If sect.Section.Equals(Section, StringComparison.CurrentCultureIgnoreCase) Then
					Return sect.RemoveKey(Key)
				End If
			Next
			Return False
		End Function

		''' <summary>
		''' Löscht alle Sections aus de Ini-Datei
		''' </summary>
		Public Sub Clear()
			sectionList.Clear()
		End Sub

		''' <summary>
		''' Read a given inifile
		''' </summary>
		''' <param name="FileName">Includes the Filename and Path</param>
		''' <returns>Returns false if Filename not found or a read error occured</returns>
		Public Function LoadFromFile(ByVal FileName As String) As Boolean
			If Not File.Exists(FileName) Then
				Return False
			End If

			Try
				Dim fstream As FileStream = New FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.Read)
				' Encoding.Default is the system ANSI code page, while the Stream methods use
				' UTF-8. Files and streams therefore do not share an encoding.
				Dim reader As TextReader = New StreamReader(fstream, System.Text.Encoding.Default)
				Dim sLine As String

				' Existing data is cleared only after the file has been opened. A missing file
				' leaves the current settings untouched, but a read error after this point leaves
				' them partly loaded.
				Me.Clear()

				Dim sSection As String = ""
				' Alle Zeilen der Datei aufgrund identifizieren und in die InternList übertragen
				Do
					sLine = reader.ReadLine()
					If sLine IsNot Nothing Then
						' Leerzeichen abschneiden und Ausgabesstring auf Länge prüfen
						sLine = sLine.Trim()
						If sLine.Length > 0 Then
							' A section header needs "[" first and "]" last on the trimmed line.
							' Until the first header, entries go to the section named "". "[]"
							' also selects that section.
							If sLine(0) = "["c AndAlso sLine(sLine.Length - 1) = "]"c Then
								' Neue Sektion
								sSection = sLine.Substring(1, sLine.Length - 2).Trim()
							Else
								' Identifier und Value ermitteln
								Dim iIndex As Integer = sLine.IndexOf("="c)

								' Lines without "=" or starting with "=" are skipped. Only the
								' first "=" splits, and the key and value are not trimmed: "a =
								' b=c" gives key "a " and value " b=c".
								If iIndex > 0 Then
									Dim sIdent As String = sLine.Substring(0, iIndex)
									Dim sValue As String = sLine.Substring(iIndex + 1, sLine.Length - iIndex - 1)

									Me.SetValue(sSection, sIdent, sValue)
								End If
							End If
						End If
					End If
				Loop While sLine IsNot Nothing

				' Reader schließen und Objekt freigeben
				reader.Close()

				reader = Nothing

				Return True
			Catch ex As IOException
				' Only IOException is caught. Other exceptions, such as denied access, reach the
				' caller, and the reader is then left open.
				MessageBox.Show(ex.ToString())
				Return False
			End Try
		End Function

		''' <summary>
		''' Writes to an inifile
		''' </summary>
		''' <param name="FileName">Includes the Filename and Path of the file to write to</param>
		''' <returns>Returns false in case of a error</returns>
		Public Function SaveToFile(ByVal FileName As String) As Boolean
			Try
				' FileMode.Create replaces any existing file. FileShare.None blocks other access
				' until the writer is closed.
				Dim fstream As FileStream = New FileStream(FileName, FileMode.Create, FileAccess.Write, FileShare.None)
				Dim writer As StreamWriter = New StreamWriter(fstream, System.Text.Encoding.Default)
				Using writer
					Do
						For Each sect As IniSection In Me.sectionList
							writer.WriteLine("[" + sect.Section + "]")
							For Each kv As IniKeyValue In sect.KeyValueList
								writer.WriteLine(kv.Key & "=" & kv.Value)
							Next
							' Leerzeile ausgeben
							writer.WriteLine("")
						Next

						' Daten abschließen
						writer.Close()

						writer = Nothing
						' This Do block runs exactly once, and Exit Do leaves it after the single
						' pass.
						Exit Do
					Loop
				End Using
				Return True
			Catch ex As IOException
				MessageBox.Show(ex.ToString())
				Return False
			End Try
		End Function

		''' <summary>
		''' Lädt ini-Text aus dem Stream
		''' </summary>
		''' <param name="stream">Stream mit ini-Inhalt</param>
		''' <returns>True, wenn der Inhalt erfolgreich geladen wurde</returns>
		Public Function LoadFromStream(ByRef stream As Stream) As Boolean
			If stream Is Nothing Then
				Return False
			End If

			' LoadFromStream always reads from the start, whatever the caller's position, so the
			' stream must be seekable.
			stream.Position = 0
			Try
				Dim reader As TextReader = New StreamReader(stream, System.Text.Encoding.UTF8)
				Dim sLine As String

				Me.Clear()

				Dim sSection As String = ""
				' Alle Zeilen der Datei aufgrund identifizieren und in die InternList übertragen
				Do
					sLine = reader.ReadLine()
					If sLine IsNot Nothing Then
						' Leerzeichen abschneiden und Ausgabesstring auf Länge prüfen
						sLine = sLine.Trim()
						If sLine.Length > 0 Then
							If sLine(0) = "["c AndAlso sLine(sLine.Length - 1) = "]"c Then
								' Neue Sektion
								sSection = sLine.Substring(1, sLine.Length - 2).Trim()
							Else
								' Identifier und Value ermitteln
								Dim iIndex As Integer = sLine.IndexOf("="c)

								If iIndex > 0 Then
									Dim sIdent As String = sLine.Substring(0, iIndex)
									Dim sValue As String = sLine.Substring(iIndex + 1, sLine.Length - iIndex - 1)

									Me.SetValue(sSection, sIdent, sValue)
								End If
							End If
						End If
					End If
				Loop While sLine IsNot Nothing

				' Reader schließen und Objekt freigeben
				reader.Close()

				reader = Nothing

				Return True
			Catch ex As IOException
				MessageBox.Show(ex.ToString())
				Return False
			End Try
		End Function

		''' <summary>
		''' Saves ini-Text to the specified stream
		''' </summary>
		''' <param name="stream">Target stream</param>
		''' <returns>True, wenn der Inhalt erfolgreich geschrieben wurde</returns>
		Public Function SaveToStream(ByRef stream As Stream) As Boolean
			If stream Is Nothing Then
				Return False
			End If

			Try
				' Encoding.UTF8 writes a byte order mark, which the StreamReader in the Text
				' getter skips.
				Dim writer As StreamWriter = New StreamWriter(stream, System.Text.Encoding.UTF8)
				Do
					For Each sect As IniSection In Me.sectionList
						writer.WriteLine("[" + sect.Section + "]")
						For Each kv As IniKeyValue In sect.KeyValueList
							writer.WriteLine(kv.Key & "=" & kv.Value)
						Next
						' Leerzeile ausgeben
						writer.WriteLine("")
					Next

					' Daten abschließen
					writer.Flush()
					' The writer is flushed but not closed, so the caller's stream stays open. The
					' rewind to position 0 lets the Text getter read the result from the start.
					stream.Position = 0
					Exit Do
				Loop
				Return True
			Catch ex As IOException
				MessageBox.Show(ex.ToString())
				Return False
			End Try
		End Function

		''' <summary>
		''' Returns a string value from an Ini-file
		''' </summary>
		''' <param name="Section">Section to read from</param>
		''' <param name="Key">Identifier to read</param>
		''' <param name="DefaultValue">DefaultValue. Will occur in case of an error</param>
		''' <returns>On success, returns the read value. On error, returns the default value</returns>
		Public Function ReadString(ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String) As String
			' DefaultValue is passed ByRef into GetValue, which overwrites it only when the
			' section holds the key, so a missing section or key gives the default.
			Me.GetValue(Section, Key, DefaultValue)
			Return DefaultValue
		End Function

		''' <summary>
		''' Writes a string value to the Ini-file
		''' </summary>
		''' <param name="Section">Section to write to</param>
		''' <param name="Key">Identifier to write to</param>
		''' <param name="Value">Value to write</param>
		Public Sub WriteString(ByVal Section As String, ByVal Key As String, ByVal Value As String)
			Me.SetValue(Section, Key, Value)
		End Sub

		''' <summary>
		''' Returns an integer value from an Ini-file
		''' </summary>
		''' <param name="Section">Section to read from</param>
		''' <param name="Key">Identifier to read</param>
		''' <param name="DefaultValue">DefaultValue. Will occur in case of an error</param>
		''' <returns>On success, returns the read value. On error, returns the default value</returns>
		Public Function ReadInteger(ByVal Section As String, ByVal Key As String, ByVal DefaultValue As Integer) As Integer
			Dim str As String = ""

			If Me.GetValue(Section, Key, str) Then
				Dim val As Integer = 0

				Try
					' Empty, non-numeric or out-of-range text (e.g. "3000000000") throws here, and
					' the Catch turns it into the default.
					val = Convert.ToInt32(str)
					Return val
				Catch
					Return DefaultValue
				End Try
			Else
				Return DefaultValue
			End If
		End Function

		''' <summary>
		''' Writes an integer value to the Ini-file
		''' </summary>
		''' <param name="Section">Section to write to</param>
		''' <param name="Key">Identifier to write to</param>
		''' <param name="Value">Value to write</param>
		Public Sub WriteInteger(ByVal Section As String, ByVal Key As String, ByVal Value As Integer)
			Me.SetValue(Section, Key, Value.ToString())
		End Sub

		''' <summary>
		''' Returns a boolean value from an Ini-file
		''' </summary>
		''' <param name="Section">Section to read from</param>
		''' <param name="Key">Identifier to read</param>
		''' <param name="DefaultValue">DefaultValue. Will occur in case of an error</param>
		''' <returns>On success, returns the read value. On error, returns the default value</returns>
		Public Function ReadBool(ByVal Section As String, ByVal Key As String, ByVal DefaultValue As Boolean) As Boolean
			Dim str As String = ""

			If Me.GetValue(Section, Key, str) Then
				Dim val As Integer = 0

				Try
					' Only integer text is accepted: any nonzero number is true, and 0 is false.
					' Words such as "true" fail to convert, so the default is returned.
					val = Convert.ToInt32(str)
					Return val <> 0
				Catch
					Return DefaultValue
				End Try
			Else
				Return DefaultValue
			End If
		End Function

		''' <summary>
		''' Writes a boolean value to the Ini-File
		''' </summary>
		''' <param name="Section">Section to write to</param>
		''' <param name="Key">Identifier to write to</param>
		''' <param name="Value">Value to write</param>
		Public Sub WriteBool(ByVal Section As String, ByVal Key As String, ByVal Value As Boolean)
			' Convert.ToInt32 maps True to 1 and False to 0, the same form ReadBool parses.
			Dim val As Integer = Convert.ToInt32(Value)
			Me.SetValue(Section, Key, val.ToString())
		End Sub

		''' <summary>
		'''  Returns all sections from the current ini-file
		''' </summary>
		Public Function GetSections() As String()
			Return Me.GetSectionNames()
		End Function

		''' <summary>
		'''  determines wether a section exists or not
		''' </summary>
		Public Function SectionExists(ByVal Section As String) As Boolean
			Dim sections As String() = Me.GetSections()
			Dim i As Integer = 0
			Do While i < sections.Length
				If sections(i).Equals(Section, StringComparison.CurrentCultureIgnoreCase) Then
					Return True
				End If
				i += 1
			Loop
			Return False
		End Function

#Region "Property String"

		''' <summary>
		''' Returns the inifile as string
		''' </summary>
		Public Property Text() As String
			Get
				' Writes inifile to MemoryStream
				Dim fstream As Stream = New MemoryStream()
				' This relies on SaveToStream leaving the MemoryStream flushed and rewound to 0.
				Me.SaveToStream(fstream)

				Dim reader As StreamReader = New StreamReader(fstream, System.Text.Encoding.UTF8)
				Return reader.ReadToEnd()
			End Get

			Set(ByVal Value As String)
				' Writes string to inifile
				Dim buffer As Byte() = System.Text.Encoding.UTF8.GetBytes(Value)
				' LoadFromStream rewinds this stream itself before reading.
				Dim fstream As Stream = New MemoryStream(buffer)

				Me.LoadFromStream(fstream)
			End Set
		End Property

#End Region ' Property String

#Region "Append"

		''' <summary>
		'''  Appends an inifile to this inifile
		''' </summary>
		Public Sub Append(ByVal IniText As String, ByVal Overwrite As Boolean)
			Dim appendIni As IniFile = New IniFile()
			Try
				Do
					' Parsing replaces the empty temporary object's content. This object changes
					' only through the following Append.
					appendIni.Text = IniText
					Me.Append(appendIni, Overwrite)
					Exit Do
				Loop
			Catch ex As Exception
				MessageBox.Show(ex.Message, "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
			End Try
		End Sub

		''' <summary>
		''' Appends an inifile to this inifile
		''' </summary>
		''' <param name="Overwrite">When true - the Values from the callimg ini-file overwrites the values of this ini-file</param>
		Public Sub Append(ByRef iniFile As IniFile, ByVal Overwrite As Boolean)
			Try
				Dim sections As String() = iniFile.GetSections()
				Dim i As Integer
				For i = 0 To sections.Length - 1
					Dim section As String = sections(i)

					' Only keys are copied, so a section of the other file with no keys is not
					' added.
					Dim Keys As String() = iniFile.GetIdentifiers(section)
					For Each Key As String In Keys
						' When Overwrite is set, values already present here are replaced.
						' Otherwise only keys missing here are added.
						If Overwrite Then
							' Overwrite, do it allways
							Me.WriteString(section, Key, iniFile.ReadString(section, Key, ""))
						Else
							' Only if not exists
							If Not Me.KeyExists(section, Key) Then
								Me.WriteString(section, Key, iniFile.ReadString(section, Key, ""))
							End If
						End If
					Next
				Next i
			Catch ex As Exception
				MessageBox.Show(ex.Message, "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
			End Try
		End Sub

#End Region ' Append

	End Class

#End Region ' INIFile

End Namespace
