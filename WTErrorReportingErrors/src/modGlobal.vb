''' <summary>
''' State the part shares: the live ErrorReporting, set by its constructor, and the loaded language.
''' </summary>
Friend Module modGlobal

	Friend ErrorReporting As ErrorReporting = Nothing
	Friend Language As WTLanguageManager.Classes.Language = Nothing

	''' <summary>
	''' The loaded language's text for vID, else vDefault.
	''' </summary>
	Friend Function GetStringByID(ByVal vID As Integer, ByVal vDefault As String) As String
		Dim vText As String = Nothing
		If (Language IsNot Nothing) Then vText = Language.GetString(vID)
		Return If(String.IsNullOrEmpty(vText), vDefault, vText)
	End Function

	''' <summary>
	''' A readable size in the largest unit that keeps it at 1 or more, such as "15.6 GB".
	''' </summary>
	Friend Function FormatByteSize(ByVal vBytes As Long) As String
		Dim vUnits() As String = {"bytes", "KB", "MB", "GB", "TB"}
		Dim vSize As Double = vBytes
		Dim vUnit As Integer = 0
		While vSize >= 1024 AndAlso vUnit < vUnits.Length - 1
			vSize /= 1024
			vUnit += 1
		End While
		If vUnit = 0 Then Return String.Format("{0} bytes", vBytes)
		Return String.Format("{0:0.0} {1}", vSize, vUnits(vUnit))
	End Function

End Module
