' Appends timestamped entries to a plain-text log file, whose path and on/off switch come from the
' constructors or the FileName and Enabled properties. Each Log call opens the file, writes one
' block and closes it again, so no handle is held between calls and entries from both overloads
' can mix in one file. Nothing is written while logging is disabled or the path is blank, and
' write errors are shown in a message box instead of being thrown.
Imports System.IO

Namespace GlobalPath
Public Class DMLogging

        Private m_Path As String
        Private m_LogingEnabled As Boolean

        ''' <summary>
        ''' This form starts disabled with no path, so Log does nothing until FileName and Enabled
        ''' are set.
        ''' </summary>
        Public Sub New()
                m_Path = ""
                m_LogingEnabled = False
        End Sub

        ''' <summary>
        ''' Logging is on by default here. Passing False keeps the path but writes nothing until
        ''' Enabled is set.
        ''' </summary>
        Public Sub New(logFileName As String, Optional logEnabled As Boolean = True)
                m_Path = logFileName
                m_LogingEnabled = logEnabled
        End Sub

        Protected Overrides Sub Finalize()
            MyBase.Finalize()
        End Sub

        Public Property FileName As String
                Set(value As String)
                        m_Path = value
                End Set
                Get
                        Return m_Path
                End Get
        End Property

        Public Property Enabled As Boolean
                Set(value As Boolean)
                        m_LogingEnabled = value
                End Set
                Get
                        Return m_LogingEnabled
                End Get
        End Property

        Public Sub Log(logCategory As String, logMessage As String, logResult As String)

                If Not m_LogingEnabled Then Exit Sub

                ' A blank or whitespace-only path skips writing silently. A path set to Nothing
                ' through FileName makes Trim throw here, outside the Try.
                If m_Path.Trim = "" Then
                        Exit Sub
                End If

                Try
                        Dim sw As StreamWriter = Nothing
                        ' Appends when the file exists and creates it otherwise, so earlier
                        ' entries are kept across runs.
                        If (File.Exists(m_Path)) Then
                                sw = File.AppendText(m_Path)
                        Else
                                sw = File.CreateText(m_Path)
                        End If

                        Using sw
                                ' Each entry is a fixed four-line block with a millisecond
                                ' timestamp, followed by a dashed separator line.
                                sw.WriteLine("Datum und Zeit: {0}", DateTime.Now.ToString("dd.MM.yyyy HH:mm:ss.fff"))
                                sw.WriteLine("Kategorie: {0}", logCategory)
                                sw.WriteLine("Message: {0}", logMessage)
                                sw.WriteLine("Ergebnis: {0}", logResult)
                                sw.WriteLine("-------------------------------------------------------")
                                sw.Close()
                        End Using

                Catch ex As Exception
                        ' Exceptions such as a locked or unreachable file are shown to the user
                        ' and the entry is lost; the caller is never told.
                        MessageBox.Show(ex.Message, "Fehler in Log-Routine", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End Try

        End Sub

        ''' <summary>
        ''' Free-text form: writes the timestamp and then the text between two separator lines,
        ''' instead of the category, message and result fields.
        ''' </summary>
        Public Sub Log(Text As String)

                If Not m_LogingEnabled Then Exit Sub

                If m_Path.Trim = "" Then
                        Exit Sub
                End If

                Try
                        Dim sw As StreamWriter = Nothing
                        If (File.Exists(m_Path)) Then
                                sw = File.AppendText(m_Path)
                        Else
                                sw = File.CreateText(m_Path)
                        End If

                        Using sw
                                sw.WriteLine("Datum und Zeit: {0}", DateTime.Now.ToString("dd.MM.yyyy HH:mm:ss.fff"))
                                sw.WriteLine("-------------------------------------------------------")
                                sw.WriteLine(Text)
                                sw.WriteLine("-------------------------------------------------------")
                                sw.Close()
                        End Using

                Catch ex As Exception
                        MessageBox.Show(ex.Message, "Fehler in Log-Routine", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End Try

        End Sub

End Class
End Namespace
