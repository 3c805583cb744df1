' Looks up localized strings through a ResourceManager, matching names without regard to case.
' cambiarIdioma sets the UI culture on the calling thread and as the default for threads started
' later, and all lookups read that culture. GetString returns the name itself when no resource
' matches. The two enumeration methods list every entry in the resource set for the current UI
' culture.
Imports System.Globalization
Imports System.Resources


Public Class Localizer
    Private manager As ResourceManager


    Public Sub New(ByVal basename As String, ByVal assembly As System.Reflection.Assembly)
        manager = New ResourceManager(basename, assembly)
        ' With this set, "Title" and "title" resolve to the same entry.
        manager.IgnoreCase = True

    End Sub

    Public Sub cambiarIdioma(ByVal cultura As String)


        ' A blank or whitespace-only name leaves the culture unchanged, while an unknown name
        ' makes GetCultureInfo throw.
        If cultura.Trim <> "" Then
            Threading.Thread.CurrentThread.CurrentUICulture = CultureInfo.GetCultureInfo(cultura)
            ' Threads started later, such as the serial port's, build their texts in it too.
            CultureInfo.DefaultThreadCurrentUICulture = CultureInfo.GetCultureInfo(cultura)
        End If

    End Sub

    Public Function getCultureNativeName() As String
        Dim cultureName As String = ""

        ' A specific culture such as "es-ES" reports its neutral parent "es", so the same language
        ' name is shown for every region.
        If Threading.Thread.CurrentThread.CurrentUICulture.IsNeutralCulture Then
            cultureName = Threading.Thread.CurrentThread.CurrentUICulture.NativeName
        Else
            cultureName = Threading.Thread.CurrentThread.CurrentUICulture.Parent.NativeName
        End If

        Return CultureInfo.CurrentCulture.TextInfo.ToTitleCase(cultureName)
    End Function

    Public Function GetString(ByVal nombre As String) As String


        If nombre Is Nothing Then
            Return ""
        End If

        Dim value As String = manager.GetString(nombre)

        If value Is Nothing Then
            ' Returning the name makes an untranslated text visible as its name instead of
            ' disappearing.
            Return nombre
        End If

        Return value

    End Function

    Public Function GetStringsValues() As String()

        ' This reads the CurrentUICulture set by cambiarIdioma, as GetString does. The last True
        ' lets lookup fall back to parent cultures.
        Dim dict As IDictionaryEnumerator = manager.GetResourceSet(CultureInfo.CurrentUICulture, True, True).GetEnumerator()
        Dim traducciones_list As New List(Of String)

        While dict.MoveNext()
            traducciones_list.Add(dict.Value)
        End While

        Return traducciones_list.ToArray

    End Function
    Public Function GetStringsKeysAndValues() As KeyValuePair(Of String, String)()

        Dim dict As IDictionaryEnumerator = manager.GetResourceSet(CultureInfo.CurrentUICulture, True, True).GetEnumerator()
        Dim traducciones_list As New List(Of KeyValuePair(Of String, String))

        While dict.MoveNext()
            traducciones_list.Add(New KeyValuePair(Of String, String)(dict.Key, dict.Value))

        End While

        Return traducciones_list.ToArray

    End Function
End Class
