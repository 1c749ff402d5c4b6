Option Strict On

''' <summary>
''' The program's hidden string table. Its texts are not part of these sources, and by the
''' project's rule nothing is decoded or put in their place: each id gives the stable placeholder
''' "S" &amp; id (19981 gives "S19981"), a valid XML name that is not a number. Jobs that depend on
''' a real text (file dialog filters, file extensions, field and element names) see the placeholder.
''' </summary>
Friend Class ResourceStrings

    Public Shared Function LookupString(id As Integer) As String
        Return "S" & id.ToString()
    End Function

End Class
