''' <summary>
''' Holds two shared, writable string settings visible across the assembly.
''' </summary>
Friend Module AppConstants
	Public CertificatePassword As String = ""
	Public SignatureKey As String = ""
End Module
