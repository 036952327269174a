''' <summary>
''' State the part shares: the live UsagesReporting, set by its constructor, and the loaded language.
''' </summary>
Friend Module modGlobal

    Friend UsagesReporting As UsagesReporting = Nothing
    Friend Language As WTLanguageManager.Classes.Language = Nothing

    ''' <summary>
    ''' The loaded language's text for vID, else vDefault.
    ''' </summary>
    Friend Function GetStringByID(ByVal vID As Integer, ByVal vDefault As String) As String
        Dim vText As String = Nothing
        If Language IsNot Nothing Then vText = Language.GetString(vID)
        Return If(String.IsNullOrEmpty(vText), vDefault, vText)
    End Function

End Module
