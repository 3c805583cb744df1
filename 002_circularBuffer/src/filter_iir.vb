''' <summary>
''' Cascade of IIR stages. Stage 0 reads the input, each later stage reads the salida of the stage
''' before it, and the filter's salida is the last stage's.
''' </summary>
Public Class filter_iir
    Inherits filter

    Private _etapas As New List(Of filter_iir_stage)
    Sub New(ByVal nombreFiltro As String, ByVal numList As Double(), ByVal denList As Double(), ByVal tamaño_salida As Integer, ByVal gananciaFiltro As Double)
        Me.name = nombreFiltro
        _etapas.Clear()
        'creamos una etapa
        nuevaEtapa(numList, denList, tamaño_salida, gananciaFiltro)

    End Sub

    Sub New(ByVal nombreFiltro As String, ByVal etapasFiltrado As filter_iir_stage())
        'Si se pasa directamente el array con los filtros compuestos
        'ya no se puede introducir l ganancia adicional.
        'pero pasando cada uno de ellos si se puede introducir,
        'el último es el que la tiene.

        Me.name = nombreFiltro
        _etapas.Clear()
        For i As Integer = 0 To etapasFiltrado.Count - 1
            ' Each stage goes through the filter_iir_stage constructor instead of being stored as
            ' given; clone relies on this path.
            _etapas.Add(New filter_iir_stage(etapasFiltrado(i)))
        Next

    End Sub

    Sub New(ByVal nombreFiltro As String, ByVal etapaFiltrado As filter_iir_stage)
        'Si se pasa directamente el filtro compuesto
        'ya no se puede introducir l ganancial adicional.
        'pero pasando cada uno de ellos si se puede introducir,
        'y el último es el que la tiene.
        Me.name = nombreFiltro
        _etapas.Clear()
        _etapas.Add(New filter_iir_stage(etapaFiltrado))

    End Sub

    Private Sub nuevaEtapa(ByVal numList As Double(), ByVal denList As Double(), ByVal tamaño_salida As Integer, ByVal gananciaFiltro As Double)
        Dim etapa As New filter_iir_stage(numList, denList, tamaño_salida, gananciaFiltro)
        _etapas.Add(etapa)

    End Sub

    Public Property etapas As List(Of filter_iir_stage)
        Get
            Dim lista As New List(Of filter_iir_stage)
            For i As Integer = 0 To _etapas.Count - 1
                ' The returned list is new, but it holds the same stage objects, so changes made
                ' to a stage reach this filter.
                lista.Add(_etapas(i))
            Next
            Return lista
        End Get
        Set(value As List(Of filter_iir_stage))
            _etapas.Clear()
            For i As Integer = 0 To value.Count - 1
                ' Stores the given stage objects themselves, not new ones.
                _etapas.Add(value(i))
            Next

        End Set
    End Property


    Public Overrides ReadOnly Property salida As circularBuffer(Of Double)
        Get
            'la salida es la de la ultima etapa de filtro
            If _etapas.Count > 0 Then
                Return _etapas(_etapas.Count - 1).salida

            End If
            ' With no stages there is no output buffer.
            Return Nothing

        End Get
    End Property

    Public Overrides Function clone() As filter
        Return New filter_iir(name, _etapas.ToArray)

    End Function

    Public Overrides Sub clear()
        For Each item As filter_iir_stage In _etapas
            ' Every stage is cleared, since later stages read the earlier outputs.
            item.salida.clear()

        Next

    End Sub

    Public Overrides Function execute(ByRef entrada As circularBuffer(Of UShort), Optional punto As Integer = -1) As Double
        Dim resultado As Double
        'la salida de la ultima da el resultado
        If _etapas.Count > 0 Then
            ' In point mode each later stage filters the newest point of the previous stage's
            ' salida; in block mode (punto < 0) it filters that whole salida. With no stages 0 is
            ' returned.
            resultado = _etapas(0).execute(entrada, punto)
            If _etapas.Count > 1 Then
                For i As Short = 1 To (_etapas.Count - 1)
                    resultado = _etapas(i).execute((_etapas(i - 1).salida), If(punto < 0, punto, _etapas(i - 1).salida.count - 1))

                Next
            End If
        End If
        Return resultado


    End Function

    Public Overrides Function execute(ByRef entrada As circularBuffer(Of Short), Optional punto As Integer = -1) As Double
        Dim resultado As Double
        'la salida de la ultima da el resultado
        If _etapas.Count > 0 Then
            resultado = _etapas(0).execute(entrada, punto)
            If _etapas.Count > 1 Then
                For i As Short = 1 To (_etapas.Count - 1)
                    resultado = _etapas(i).execute((_etapas(i - 1).salida), If(punto < 0, punto, _etapas(i - 1).salida.count - 1))

                Next
            End If
        End If
        Return resultado


    End Function

    Public Overrides Function execute(ByRef entrada As circularBuffer(Of Single), Optional punto As Integer = -1) As Double
        Dim resultado As Double
        'la salida de la ultima da el resultado
        If _etapas.Count > 0 Then
            resultado = _etapas(0).execute(entrada, punto)
            If _etapas.Count > 1 Then
                For i As Integer = 1 To (_etapas.Count - 1)
                    resultado = _etapas(i).execute((_etapas(i - 1).salida), If(punto < 0, punto, _etapas(i - 1).salida.count - 1))

                Next
            End If
        End If
        Return resultado

    End Function

    Public Overrides Function execute(ByRef entrada As circularBuffer(Of Double), Optional punto As Integer = -1) As Double
        Dim resultado As Double
        'la salida de la ultima da el resultado
        If _etapas.Count > 0 Then
            resultado = _etapas(0).execute(entrada, punto)
            If _etapas.Count > 1 Then
                For i As Integer = 1 To (_etapas.Count - 1)
                    resultado = _etapas(i).execute((_etapas(i - 1).salida), If(punto < 0, punto, _etapas(i - 1).salida.count - 1))

                Next
            End If
        End If
        Return resultado

    End Function


End Class
