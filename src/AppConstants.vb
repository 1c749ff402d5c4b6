''' <summary>
''' Both values start empty, and nothing in this module assigns them.
''' </summary>
Friend Module AppConstants
	Public PrimaryValue As String = ""
	Public SecondaryValue As String = ""
End Module
