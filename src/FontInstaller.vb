Friend Class FontInstaller
	''' <summary>
	''' Проверка наличия шрифта на системе
	''' </summary>
	''' <param name="fontName">наименование шрифта</param>
	''' <returns>True наличия шрифта на системе</returns>
	Public Function IsFontInstalled(ByVal fontName As String) As Boolean
		' получаем список всех шрифтов в системе
		Using installFonts As New System.Drawing.Text.InstalledFontCollection()
			Dim collection As System.Drawing.FontFamily()
			collection = installFonts.Families
			Dim i As Integer
			For i = 0 To collection.Length - 1
				Dim Font As System.Drawing.FontFamily
				Font = collection(i)
				' The match is case-insensitive but on the whole family name, so a partial name never
				' matches.
				If (String.Compare(fontName, Font.Name, True) = 0) Then
					Return (True)
				End If

			Next
		End Using
		Return (False)
	End Function

	''' <summary>
	''' Структура возвращаемого значения
	''' </summary>
	Public Structure FontInfo
		''' <summary>
		''' Наименование шрифта
		''' </summary>
		Public FamilyName As String

		''' <summary>
		''' Наименование основового шрифта на выбор
		''' </summary>
		Public SourceFile As String

		''' <summary>
		''' Наименование PdfSharp шрифта варианты CID
		''' </summary>
		Public Label As String

		''' <summary>
		''' Размера шрифта для Pdf
		''' </summary>
		Public Dpi As Integer
	End Structure
	''' <summary>
	''' Расположение шрифтов и предопределенные значения, для Windows и MacOs
	''' </summary>
	''' <returns>Загрузка шрифтов и предопределенные значения для Windows и MacOs</returns>
	Public Function GetFontInfo() As FontInfo
		' Arial is the fallback when neither font is found. An empty FamilyName marks that case.
		Dim omsShrifts As New FontInfo
		omsShrifts.FamilyName = ""
		omsShrifts.SourceFile = "Arial.ttf"
		omsShrifts.Label = "Arial.ttf"
		omsShrifts.Dpi = 120
		' OMS404 wins whenever it is present, even if BCever is also installed, and it uses twice
		' the Dpi.
		If IsFontInstalled("OMS404") Then
			omsShrifts.FamilyName = "OMS404"
			omsShrifts.SourceFile = "OMS404.ttf"
			omsShrifts.Label = "OMS404-bc"
			omsShrifts.Dpi = 240
		Else
			If IsFontInstalled("BCever") Then
				omsShrifts.FamilyName = "BCever"
				omsShrifts.SourceFile = "BCever.ttf"
				omsShrifts.Label = "BCever"
				omsShrifts.Dpi = 120
			End If
		End If

		Return omsShrifts
	End Function

	''' <summary>
	''' Проверка наличия лицентрированного шрифта на ключевом устройстве
	''' </summary>
	''' <returns>True - подготовка выполнена</returns>
	Public Function EnsureFontInstalled() As Boolean
		' The installer is expected in a fonts subfolder next to the executable.
		Dim pathChrackInstall As String = PathHelper.AddTrailingSeparator(System.IO.Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath)) & "fonts\CharackInstall.exe"
		If System.IO.File.Exists(pathChrackInstall) Then
			System.Windows.Forms.MessageBox.Show("Для подготовки системы к работе запустите CharackInstall.exe от имени Администратора, дождитесь выполнения и перезапустить систему")
			Dim start As New System.Diagnostics.ProcessStartInfo
			start.FileName = pathChrackInstall
			start.WindowStyle = System.Diagnostics.ProcessWindowStyle.Normal
			Dim procs As Process = Process.Start(start)
			' This blocks the calling thread until the installer exits, so the check below runs
			' after it.
			procs.WaitForExit()
		Else
			System.Windows.Forms.MessageBox.Show("Файл CharackInstall.exe в каталоге '" & pathChrackInstall & "' не найден, проверьте условия лицензирования и продублируйте установку", System.Windows.Forms.Application.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
			' A missing installer returns False without checking the fonts.
			Return False
		End If
		' Success is judged by BCever only, whatever the installer did.
		Return IsFontInstalled("BCever")
	End Function
End Class
