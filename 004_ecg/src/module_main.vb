Imports System.Reflection
''' <summary>
''' "ecg.strings" must match the embedded resource base name, or every lookup returns its key.
''' </summary>
Public Module module_main

    ''' <summary>
    ''' Localización de recursos de idioma
    ''' </summary>
    Public loc As New Localizer("ecg.strings", Assembly.GetExecutingAssembly)


End Module
