''' <summary>
''' Pairs a minnesota string with an interpretacion string as public fields.
''' </summary>
Public Class diagnosis
    Public minnesota As String
    Public interpretacion As String

End Class
