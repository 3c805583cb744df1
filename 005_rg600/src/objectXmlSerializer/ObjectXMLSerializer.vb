Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml.Serialization

Namespace objectXmlSerializer
''' <summary>
''' Writes an object to a file and reads it back: Document as XML through XmlSerializer, Binary
''' through BinaryFormatter. Save replaces an existing file; errors reach the caller.
''' </summary>
Public Class ObjectXMLSerializer(Of T)

    Public Shared Sub Save(ByVal obj As T, ByVal path As String, ByVal format As SerializedFormat)
        Using stream As New FileStream(path, FileMode.Create, FileAccess.Write)
            If format = SerializedFormat.Document Then
                Dim serializer As New XmlSerializer(GetType(T))
                serializer.Serialize(stream, obj)
            Else
                Dim formatter As New BinaryFormatter
                formatter.Serialize(stream, obj)
            End If
        End Using
    End Sub

    Public Shared Function Load(ByVal path As String, ByVal format As SerializedFormat) As T
        Using stream As New FileStream(path, FileMode.Open, FileAccess.Read)
            If format = SerializedFormat.Document Then
                Dim serializer As New XmlSerializer(GetType(T))
                Return DirectCast(serializer.Deserialize(stream), T)
            End If
            Dim formatter As New BinaryFormatter
            Return DirectCast(formatter.Deserialize(stream), T)
        End Using
    End Function
End Class
End Namespace
