Option Strict On

''' <summary>
''' Message texts and captions of the database and resource messages. DatabaseAccess shows
''' SignatureWithIDDoesNotExist &amp; " ID:" &amp; id &amp; TheValueCouldNotBeExtractedFromTheDatabase.
''' </summary>
Friend Class LocalizationStringKey

    Public Const [Error] As String = "Fehler"
    Public Const Hint As String = "Hinweis"
    Public Const DatabaseError As String = "Datenbankfehler"
    Public Const SignatureWithIDDoesNotExist As String = "Die Unterschrift mit der"
    Public Const TheValueCouldNotBeExtractedFromTheDatabase As String = " existiert nicht. Der Wert konnte nicht aus der Datenbank gelesen werden."

End Class
