' Custom attribute that accepts one string and does not store it.
Imports rg600
Imports System

Public Class AssemblyInfoAttribute
    Inherits Attribute

    Public Sub New(ByVal str As String)
    End Sub
End Class
