''' <summary>
''' Uses reflection to copy each readable source property to the writable destination property with
''' the same name and exact type, skipping indexed getters. It returns False only when destination
''' is Nothing. Properties are read from the runtime types, so a derived object's extra properties
''' take part. A Nothing source copies nothing and still returns True.
''' </summary>
Public Class propertiesCopier(Of T)
    Public Function copy(source As T, destination As T)

        If destination Is Nothing Then
            Return False
        End If

        For Each destProp As Reflection.PropertyInfo In destination.GetType.GetProperties()

            If source IsNot Nothing Then
                'si es de solo lectura me lo salto
                If destProp.CanWrite() Then
                    For Each srcProp As Reflection.PropertyInfo In source.GetType().GetProperties()
                        If destProp.CanWrite Then
                            If srcProp.CanRead Then

                                If srcProp.Name = destProp.Name Then
                                    If srcProp.PropertyType() Is destProp.PropertyType Then

                                        If srcProp.GetGetMethod().GetParameters.Count = 0 Then
                                            destProp.SetValue(destination, srcProp.GetValue(source, Nothing), Nothing)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Next
        Return True
    End Function
End Class
