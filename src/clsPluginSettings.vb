Imports System.Xml.Serialization
Imports J2BasePI.App_Library

''' <summary>
''' The plug-in's settings, stored by the host as XML under the setting name "General".
''' </summary>
Public Class clsPluginSettings
    Public Property ConnectionStrings As New List(Of BaseConnectionString)
    Public Property TSMMainMenuName As String
    Public Property ScaleSerialInCompany As Byte
    Public Property ScaleSerialInGroup As Byte
    Public Property NumberOfScalesInGroup As Byte
    Public Property GroupPriceDivisor As Integer
    Public Property GroupReceiptPrefix As String
    Public Property GroupReceiptSerialLength As Byte
    Public Property GroupReceiptBarCodeLength As Byte
    Public Property SortOrder As Byte
    Public Property Enabled As Boolean

    ''' <summary>
    ''' An empty text, as a host that has stored nothing yet answers, gives the default settings.
    ''' </summary>
    Public Shared Function DeserializeFromXML(XML As String) As clsPluginSettings
        If XML = "" Then Return New clsPluginSettings
        Using Reader As New IO.StringReader(XML)
            Return CType(New XmlSerializer(GetType(clsPluginSettings)).Deserialize(Reader), clsPluginSettings)
        End Using
    End Function

    Public Function SerializeToXML() As String
        Using Writer As New IO.StringWriter
            Dim Serializer As New XmlSerializer(GetType(clsPluginSettings))
            Serializer.Serialize(Writer, Me)
            Return Writer.ToString
        End Using
    End Function
End Class
