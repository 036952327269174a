Imports System.Xml.Serialization

''' <summary>
''' One feature's counters in Usages.Log: how often it was used and how many files it handled.
''' </summary>
<Serializable()> _
Public Class FeatureUsages

    ''' <summary>
    ''' A new instance holds an empty name and zero counts until the host sets Name, as frmMain does
    ''' before adding it to Features.
    ''' </summary>
    Private _Name As String = ""
    Private _UsagesCount As Int32 = 0
    Private _FilesCount As Int32 = 0

    <XmlElement("name")> _
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    ''' <summary>
    ''' These element names fix the tags in Usages.Log. Renaming one would leave that value unread,
    ''' at its default, in existing logs.
    ''' </summary>
    <XmlElement("usagescount")> _
    Public Property UsagesCount() As Int32
        Get
            Return _UsagesCount
        End Get
        Set(ByVal value As Int32)
            _UsagesCount = value
        End Set
    End Property

    <XmlElement("filescount")> _
    Public Property FilesCount() As Int32
        Get
            Return _FilesCount
        End Get
        Set(ByVal value As Int32)
            _FilesCount = value
        End Set
    End Property

End Class
