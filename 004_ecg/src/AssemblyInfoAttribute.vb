Imports ecg
Public Class AssemblyInfoAttribute
  Inherits Attribute
  ''' <summary>
  ''' str is accepted and discarded; the attribute stores nothing.
  ''' </summary>
  Public Sub New(ByVal str As String)

  End Sub
End Class
