' Generic base class for settings types that persist themselves as XML. toFile deletes any
' existing file and then writes the object through ObjectXMLSerializer. fromFile deserializes into
' a temporary instance and copies its properties onto the caller's object, so existing references
' to the settings stay valid.
#Region "config file base"
<Serializable, System.Xml.Serialization.XmlRootAttribute("config", Namespace:="", IsNullable:=False)>
Public MustInherit Class configurationFile(Of T As Class)

    ''' <summary>
    ''' Excluded from both binary and XML serialization, so the copier is never written into the
    ''' file.
    ''' </summary>
    <NonSerialized()>
    <Xml.Serialization.XmlIgnoreAttribute()>
    Private propCopier As New propertiesCopier(Of T)

    Public Overridable Function toFile(ByRef cfgFile As T, ByVal path As String, _
                                     ByVal formato As objectXmlSerializer.SerializedFormat) As Boolean

        ' False is returned only when the old file cannot be deleted; an exception thrown by Save
        ' is not caught here.
        If IO.File.Exists(path) Then
            Try
                IO.File.Delete(path)
            Catch ex As Exception
                Return False
            End Try
        End If

        objectXmlSerializer.ObjectXMLSerializer(Of T).Save(cfgFile, path, formato)
        Return True

    End Function
    Public Overridable Function fromFile(ByRef cfgFile As T, ByVal path As String, _
                                       ByVal formato As objectXmlSerializer.SerializedFormat) As Boolean

        If Not IO.File.Exists(path) Then
            Return False
        End If

        Dim t_cfg As T = Nothing

        Try
            t_cfg = objectXmlSerializer.ObjectXMLSerializer(Of T).Load(path, formato)
        Catch ex As Exception
            Return False
        End Try

        ' Values are copied into the existing object rather than replacing the reference.
        copyTo(t_cfg, cfgFile)

        Return True

    End Function

    Public Sub copyTo(ByRef source As T, ByRef dest As T)
        Dim r = propCopier.copy(source, dest)
    End Sub


End Class
#End Region
