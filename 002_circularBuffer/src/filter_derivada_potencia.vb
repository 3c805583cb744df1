''' <summary>
''' Like filter_derivada, but each weighted sum is raised to _potencia before it is stored and
''' returned.
''' </summary>
Public Class filter_derivada_potencia
    Inherits filter

    Private _salida As New circularBuffer(Of Double)
    Private _index_list As New List(Of Integer)
    Private _gain_list As New List(Of Double)
    Private _ganancia As Double
    Private _potencia As Single
    Private _order As Integer = 0

    Public Sub New(ByVal nombreFiltro As String, ByVal indexList As Integer(), ByVal gainList As Double(), ByVal potencia As Single, ByVal gain As Double, ByVal tamaño_salida As Integer)

        Me.name = nombreFiltro

        'las listas se pueden inicializar al crear la clase,
        ' el orden es cero
        _order = 0
        _index_list.Clear()
        If indexList IsNot Nothing Then
            For i As Integer = 0 To (indexList.Count - 1)
                ' _order is the largest index, so outputs below it are taken as a zero sum and no
                ' negative position is read.
                If indexList(i) > _order Then _order = indexList(i)
                _index_list.Add(indexList(i))
            Next
        End If

        _gain_list.Clear()
        If gainList IsNot Nothing Then
            ' gainList needs at least as many entries as indexList, because execute reads both
            ' lists at the same position.
            For i As Integer = 0 To (gainList.Count - 1)
                _gain_list.Add(gainList(i))
            Next
        End If
        'la ganancia del filtro derivada es 1, pero se puede
        'establecer una ganancia adicional
        _ganancia = gain
        _potencia = potencia


        'definimos el tamaño del buffer circular de salida
        _salida.size = tamaño_salida


    End Sub


    Public Overrides ReadOnly Property salida As circularBuffer(Of Double)
        Get
            Return _salida

        End Get

    End Property

    Public Property index_list() As List(Of Integer)
        Get
            Dim lista As New List(Of Integer)
            For i As Integer = 0 To (_index_list.Count - 1)
                lista.Add(_index_list.Item(i))
            Next
            Return lista
        End Get
        Set(value As List(Of Integer))
            _order = 0
            _index_list.Clear()
            For i As Integer = 0 To (value.Count - 1)
                If value(i) > _order Then _order = value(i)
                _index_list.Add(value(i))
            Next

        End Set
    End Property


    Public Property gain_list() As List(Of Double)
        Get
            Dim lista As New List(Of Double)
            For i As Integer = 0 To (_gain_list.Count - 1)
                lista.Add(_gain_list.Item(i))
            Next
            Return lista

        End Get
        Set(value As List(Of Double))
            _gain_list.Clear()
            For i As Integer = 0 To (value.Count - 1)
                _gain_list.Add(value(i))
            Next

        End Set
    End Property


    Public Property ganancia As Double
        Get
            Return _ganancia
        End Get
        Set(value As Double)
            _ganancia = value
        End Set
    End Property

    Public Property potencia As Single
        Get
            Return _potencia
        End Get
        Set(value As Single)
            _potencia = value
        End Set
    End Property


    Public Overrides Function clone() As filter
        ' The clone gets the same settings and a new empty salida of the same size.
        Return New filter_derivada_potencia(name, _index_list.ToArray, _gain_list.ToArray, _potencia, _ganancia, _salida.size)
    End Function

    Public Overrides Sub clear()
        _salida.clear()
    End Sub

    ''' <summary>
    ''' no se usa para este tipo de señal
    ''' </summary>
    ''' <param name="entrada"></param>
    ''' <param name="punto"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function execute(ByRef entrada As circularBuffer(Of UInt16), Optional ByVal punto As Integer = -1) As Double
        ' Nothing as Double is 0, so this input type always returns 0 and leaves salida unchanged.
        Return Nothing
    End Function

    ''' <summary>
    ''' no se usa para este tipo de señal
    ''' </summary>
    ''' <param name="entrada"></param>
    ''' <param name="punto"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function execute(ByRef entrada As circularBuffer(Of Short), Optional ByVal punto As Integer = -1) As Double
        Return Nothing
    End Function

    ''' <summary>
    ''' no se usa para este tipo de señal
    ''' </summary>
    ''' <param name="entrada"></param>
    ''' <param name="punto"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function execute(ByRef entrada As circularBuffer(Of Single), Optional ByVal punto As Integer = -1) As Double
        Return Nothing

    End Function

    ''' <summary>
    ''' si no se indica un punto se filtra toda la señal asumiendo ceros
    ''' antes del principio. realmente es una señal causal: para t &lt; 0 es 0
    ''' </summary>
    ''' <param name="entrada"></param>
    ''' <param name="punto"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function execute(ByRef entrada As circularBuffer(Of Double), Optional ByVal punto As Integer = -1) As Double
        Dim resultado As Double

        'si se pasa un entero negativo se toma que se desea procesar en bloque
        'toda la señal. En caso de que sólo se quiera procesar un valor
        'basta pasar el punto en el que se lee la señal.
        If punto < 0 Then
            'reseteamos el buffer de salida
            salida.clear()
            'estamos en bloque
            'para toda la longitud de la señal
            For j As Integer = 0 To (entrada.count - 1)
                'si se esta realizando en un solo punto basta pasar ese punto
                'a la señal
                resultado = 0.0
                If j >= _order Then
                    For i As Integer = 0 To (_index_list.Count - 1)
                        'tomamos la entrada en el punto indicado mas los indices
                        'especificados
                        resultado += entrada(j - _index_list.Item(i)) * _gain_list.Item(i)
                    Next
                End If

                ' Below _order the sum is 0, and 0 ^ _potencia is 0 for a positive power, 1 for
                ' zero and infinity for a negative one. A negative sum with a fractional power
                ' gives NaN. Example: sum -2, potencia 2 gives 4.
                resultado = resultado ^ _potencia

                ' salida holds the powered value before _ganancia is applied.
                salida.add(resultado)

            Next
        Else
            resultado = 0.0
            If punto >= _order Then
                For i As Integer = 0 To (_index_list.Count - 1)
                    'tomamos la entrada en el punto indicado mas los indices
                    'especificados
                    resultado += entrada(punto - _index_list.Item(i)) * _gain_list.Item(i)
                Next
            End If

            resultado = resultado ^ _potencia
            ' Point mode appends without clearing; punto is a logical index into entrada.
            salida.add(resultado)


        End If
        'la ganancia adicional del filtro es opcional
        resultado *= Me._ganancia

        ' The power is applied before _ganancia, so the gain scales the powered value. In block
        ' mode, an empty entrada leaves the loop unrun and 0 is returned.
        Return resultado

    End Function

End Class
