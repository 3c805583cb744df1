Imports System.Globalization
Imports System.Reflection
Imports System.Resources
Imports System.Threading

Public Class Localizer
    ' The resource manager holds all of the strings
    ' for us. It takes a base name, generally the name
    ' of the file.
    Private manager As ResourceManager

    ' The assembly will be used with the manager
    Sub New(ByVal basename As String, ByVal assembly As Assembly)
        manager = New ResourceManager(basename, assembly)
        ' We don't want people to have a case sensitive ID
        manager.IgnoreCase = True
    End Sub

    ''' <summary>
    ''' Cambiar la aplicacion al idioma especificado
    ''' </summary>
    ''' <param name="cultura">Idioma (es, en, fr, ar...)</param>
    Public Sub cambiarIdioma(ByVal cultura As String)
        ' A blank or whitespace name leaves the culture unchanged. Nothing throws on Trim, and an
        ' unknown name throws CultureNotFoundException. Only the calling thread's UI culture
        ' changes.
        If cultura.Trim <> "" Then
            Thread.CurrentThread.CurrentUICulture = CultureInfo.GetCultureInfo(cultura)
        End If
    End Sub

    Public Function getCultureNativeName() As String
        Dim ret As String = ""
        ' A specific culture such as es-ES is reported through its parent, so the name has no
        ' region part.
        If Thread.CurrentThread.CurrentUICulture.IsNeutralCulture Then
            ret = Thread.CurrentThread.CurrentUICulture.NativeName
        Else
            ret = Thread.CurrentThread.CurrentUICulture.Parent.NativeName
        End If
        ' Title casing follows CurrentCulture, which can differ from the UI culture set above.
        Return System.Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(ret)

    End Function

    ''' <summary>
    ''' Lookups use the calling thread's UI culture.
    ''' </summary>
    Public Function GetString(ByVal nombre As String) As String
        Dim str As String = manager.GetString(nombre)
        ' If we got something back, return it
        ' Else return the ID as a string so we at least
        ' see something/ ex: If we don't find an entry
        ' with an ID of "cat" we return "cat".
        If str IsNot Nothing Then
            Return str
        Else
            Return nombre
        End If
    End Function

    ''' <summary>
    ''' Obtener lista de valores de la tabla de cadenas localizables
    ''' </summary>
    Public Function GetStringsValues() As String()
        ' Lists the values of the resource set found for the UI culture, falling back to parent
        ' cultures. Entries come in the enumerator's order.
        Dim resourceset As ResourceSet


        ' get resource set
        resourceset = manager.GetResourceSet(CultureInfo.CurrentUICulture, True, True)

        ' Create Enumerator to list all names of resources
        Dim en As IDictionaryEnumerator = resourceset.GetEnumerator()
        Dim lista As New List(Of String)
        ' iterate
        While en.MoveNext
            lista.Add(en.Value)

        End While
        Return lista.ToArray

    End Function

    ''' <summary>
    ''' Obtener la lista de valores (key, value) de la tabla de cadenas localizables
    ''' </summary>
    Public Function GetStringsKeysAndValues() As KeyValuePair(Of String, String)()
        ' Same lookup as GetStringsValues, keeping each key with its value.
        Dim resourceset As ResourceSet


        ' get resource set
        resourceset = manager.GetResourceSet(CultureInfo.CurrentUICulture, True, True)

        ' Create Enumerator to list all names of resources
        Dim en As IDictionaryEnumerator = resourceset.GetEnumerator()
        Dim lista As New List(Of KeyValuePair(Of String, String))
        ' iterate
        While en.MoveNext
            lista.Add(New KeyValuePair(Of String, String)(en.Key, en.Value))
        End While
        Return lista.ToArray

    End Function


End Class
