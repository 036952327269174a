' Stand-in for the maker's language library (WTLanguageManager), which can't be had here.
' Language text is plain XML: <language><string id="2000">Usages Reporting</string></language>
Imports System.Xml

Namespace Classes

    Public Class Language

        Private _Strings As New Dictionary(Of Integer, String)

        ''' <summary>
        ''' Loads language text held in memory, such as the English text in a part's resources.
        ''' </summary>
        Public Sub LoadDefaultLanguage(ByVal vText As String)
            Dim vDocument As New XmlDocument
            vDocument.LoadXml(vText)
            Fill(vDocument)
        End Sub

        ''' <summary>
        ''' Loads a language file. False, with the strings loaded before kept, when it can't be read.
        ''' </summary>
        Public Function LoadLanguage(ByVal vFilePath As String) As Boolean
            Try
                Dim vDocument As New XmlDocument
                vDocument.Load(vFilePath)
                Fill(vDocument)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The loaded text for vID, or Nothing when the language has none.
        ''' </summary>
        Public Function GetString(ByVal vID As Integer) As String
            Dim vText As String = Nothing
            _Strings.TryGetValue(vID, vText)
            Return vText
        End Function

        Private Sub Fill(ByVal vDocument As XmlDocument)
            _Strings.Clear()
            For Each vNode As XmlElement In vDocument.SelectNodes("/language/string")
                _Strings(CInt(vNode.GetAttribute("id"))) = vNode.InnerText
            Next
        End Sub

    End Class

End Namespace
