' Wraps a ResourceManager to look up localized strings by name, falling back to the name itself
' when no entry exists, and to list the current UI culture's entries as values or as key/value
' pairs. The manager is built once in the constructor and shared by every lookup.
Imports System.Globalization
Imports System.Reflection
Imports System.Resources
''' <summary>
''' Lookups by key and the listings below both use the current UI culture.
''' </summary>
Public Class localizer
    Private manager As ResourceManager

    Public Sub New(ByVal basename As String, ByVal assembly As Assembly)
        Me.manager = New ResourceManager(basename, assembly)
        ' Keys then match regardless of case, so "Titulo" and "titulo" resolve to the same entry.
        Me.manager.IgnoreCase = True
    End Sub

    Public Function GetString(ByVal nombre As String) As String
        Dim result As String
        Dim text As String = Me.manager.GetString(nombre)
        ' With no entry, the key comes back unchanged, e.g. GetString("Saludo") returns "Saludo".
        If (text Is Nothing) Then
            result = nombre
        Else
            result = text
        End If
        Return result
    End Function

    Public Function GetStringsValues() As String()
        ' With tryParents True, a culture that has no resources of its own falls back toward its
        ' parent cultures and the neutral set.
        Dim enumerator As Collections.IDictionaryEnumerator = Me.manager.GetResourceSet(CultureInfo.CurrentUICulture, True, True).GetEnumerator()
        Dim list As New Collections.Generic.List(Of String)()
        While enumerator.MoveNext()
            list.Add(CStr(enumerator.Value))
        End While
        Return list.ToArray()
    End Function

    Public Function GetStringsKeysAndValues() As KeyValuePair(Of String, String)()
        Dim enumerator As Collections.IDictionaryEnumerator = Me.manager.GetResourceSet(CultureInfo.CurrentUICulture, True, True).GetEnumerator()
        Dim list As New Collections.Generic.List(Of KeyValuePair(Of String, String))()
        While enumerator.MoveNext()
            Dim item As New KeyValuePair(Of String, String)(CStr(enumerator.Key), CStr(enumerator.Value))
            list.Add(item)
        End While
        Return list.ToArray()
    End Function

End Class
