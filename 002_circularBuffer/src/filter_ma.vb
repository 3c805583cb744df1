''' <summary>
''' Moving-average filter over Double input. execute either rebuilds salida from the whole input or
''' appends the average ending at one sample, summing up to points samples back and always dividing
''' by points. The other three input types return 0 and leave salida untouched. clone copies the
''' name, window and output size, but not the stored output.
''' </summary>
Public Class filter_ma
    Inherits filter
    Private _salida As New circularBuffer(Of Double)
#Region "constructores"
    Public Sub New(ByVal nombreFiltro As String, ByVal points As Integer, ByVal tamaño_salida As Integer)
        name = nombreFiltro
        _points = points
        _salida.size = tamaño_salida
    End Sub
#End Region
#Region "propiedades"
    Public Overrides ReadOnly Property salida() As circularBuffer(Of Double)
        Get
            Return _salida
        End Get
    End Property
    Private _points As Integer
    Public Property points() As Integer
        Get
            Return _points
        End Get
        Set(ByVal Value As Integer)
            _points = Value
        End Set
    End Property
#End Region
#Region "métodos sobrecargados privados"
#End Region
#Region "métodos sobrecargados públicos"
    Public Overrides Function clone() As filter
        Return New filter_ma(name, _points, _salida.size)
    End Function
    Public Overrides Sub clear()

        _salida.clear()

    End Sub

    Public Overloads Overrides Function execute(ByRef entrada As circularBuffer(Of UInt16), Optional punto As Integer = -1) As Double
        Return 0
    End Function
    Public Overloads Overrides Function execute(ByRef entrada As circularBuffer(Of Int16), Optional punto As Integer = -1) As Double
        Return 0
    End Function
    Public Overloads Overrides Function execute(ByRef entrada As circularBuffer(Of Single), Optional punto As Integer = -1) As Double
        Return 0
    End Function
    Public Overloads Overrides Function execute(ByRef entrada As circularBuffer(Of Double), Optional punto As Integer = -1) As Double
        Dim resultado As Double
        Dim ventana As Integer
        'cálculo de media móvil
        If punto < 0 Then
            salida.clear()
            ' The window is capped at entrada.count and samples before index 0 are skipped, yet
            ' each sum is divided by the full _points, so early outputs ramp up. With points 3,
            ' inputs 3, 6, 9 give 1, 3, 6.
            ventana = _points
            If ventana > entrada.count Then
                ventana = entrada.count
            End If
            For i As Integer = 0 To entrada.count - 1

                resultado = 0
                For j As Integer = 0 To ventana - 1
                    If i >= j Then
                        resultado += entrada(i - j)
                    End If
                Next
                ' A points value of 0 gives 0 / 0 here, so every output is NaN.
                resultado /= _points
                salida.add(resultado)

            Next

        Else

            resultado = 0
            ' Single-sample mode reads backwards from punto with the same cap and the same
            ' divisor.
            ventana = _points
            If ventana > entrada.count Then
                ventana = entrada.count
            End If
            For j As Integer = 0 To ventana - 1
                If punto >= j Then
                    resultado += entrada(punto - j)
                End If
            Next

            resultado /= _points
            salida.add(resultado)

        End If

        Return resultado
    End Function
#End Region
End Class
