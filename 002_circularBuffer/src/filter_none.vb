''' <summary>
''' A filter that ignores its input and keeps no output: it holds only its name, which clone copies,
''' clear does nothing, and each execute overload returns Nothing, which as a Double is 0.
''' </summary>
Public Class filter_none
    Inherits filter

    Public Sub New(ByVal nombreFiltro As String)
        Me.name = nombreFiltro

    End Sub

    Public Overrides ReadOnly Property salida As circularBuffer(Of Double)
        Get
            ' There is no output buffer, so code reading salida from this filter gets Nothing and
            ' must check for it.
            Return Nothing
        End Get
    End Property

    Public Overrides Function clone() As filter
        Return New filter_none(Me.name)
    End Function

    Public Overrides Sub clear()
    End Sub

    Public Overrides Function execute(ByRef entrada As circularBuffer(Of UInt16), Optional punto As Integer = -1) As Double
        ' Nothing becomes 0.0 in the Double return, whatever entrada or punto hold.
        Return Nothing

    End Function

    Public Overrides Function execute(ByRef entrada As circularBuffer(Of Short), Optional punto As Integer = -1) As Double
        Return Nothing

    End Function

    Public Overrides Function execute(ByRef entrada As circularBuffer(Of Single), Optional punto As Integer = -1) As Double
        Return Nothing

    End Function

    Public Overrides Function execute(ByRef entrada As circularBuffer(Of Double), Optional punto As Integer = -1) As Double
        Return Nothing

    End Function


End Class
