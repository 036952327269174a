Imports System.Xml.Serialization

''' <summary>
''' One error in Errors.Log: its text, when it last happened, where, and how often.
''' </summary>
<Serializable()> _
Public Class ErrorLog

	Private _Error As String = ""
	Private _ErrorDate As DateTime = DateTime.MinValue
	Private _SourceName As String = ""
	''' <summary>
	''' Starts at 1, so a new entry already counts its first occurrence; AddError raises it on each
	''' repeat of the same text and source.
	''' </summary>
	Private _Count As Integer = 1

	''' <summary>
	''' XmlSerializer matches these lowercase element names when reading Errors.Log, so renaming one
	''' leaves that value at its field default for logs that already exist.
	''' </summary>
	<XmlElement("error")> _
	Public Property [Error] As String
		Get
			Return _Error
		End Get
		Set(ByVal value As String)
			_Error = value
		End Set
	End Property

	<XmlElement("errordate")> _
	Public Property ErrorDate As DateTime
		Get
			Return _ErrorDate
		End Get
		Set(ByVal value As DateTime)
			_ErrorDate = value
		End Set
	End Property

	<XmlElement("sourcename")> _
	Public Property SourceName As String
		Get
			Return _SourceName
		End Get
		Set(ByVal value As String)
			_SourceName = value
		End Set
	End Property

	<XmlElement("count")> _
	Public Property Count As Integer
		Get
			Return _Count
		End Get
		Set(ByVal value As Integer)
			_Count = value
		End Set
	End Property

	Public Sub New(ByVal vError As String, ByVal vErrorDate As DateTime, ByVal vSourceName As String)
		_Error = vError
		_ErrorDate = vErrorDate
		_SourceName = vSourceName
	End Sub

	''' <summary>
	''' XmlSerializer needs this.
	''' </summary>
	Public Sub New()
	End Sub

End Class
