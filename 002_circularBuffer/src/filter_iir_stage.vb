''' <summary>
''' One IIR stage: y[n] = ganancia * sum(b[k]*x[n-k]) - sum(a[k]*y[n-k]) for k &gt;= 1. The a[0]
''' coefficient is never read, so the coefficients must be normalised to a[0] = 1. Outputs are kept
''' in salida and read back from it as y[n-k].
''' </summary>
Public Class filter_iir_stage
    'public
    Public salida As New circularBuffer(Of Double)

    'private
    Private _coef_num As New List(Of Double)
    Private _coef_den As New List(Of Double)
    Private _ganancia As Double

#Region "constructores"
    ''' <summary>
    ''' The coefficients are copied element by element, so the new stage shares no list with etapa.
    ''' Only the size of salida is taken, not its contents.
    ''' </summary>
    Public Sub New(ByVal etapa As filter_iir_stage)
        _coef_num.Clear()
        If etapa.coefNum IsNot Nothing Then
            For i As Integer = 0 To etapa.coefNum.Count - 1
                _coef_num.Add(etapa.coefNum(i))
            Next
        End If
        _coef_den.Clear()
        If etapa.coefDen IsNot Nothing Then
            For i As Integer = 0 To etapa.coefDen.Count - 1
                _coef_den.Add(etapa.coefDen(i))
            Next
        End If
        _ganancia = etapa.ganancia
        salida.size = etapa.salida.size

    End Sub
    ''' <summary>
    ''' A Nothing list is treated as empty. With both lists empty, OrdenFiltro returns -1 and
    ''' execute passes the input straight through.
    ''' </summary>
    Public Sub New(ByVal numList As List(Of Double), ByVal denList As List(Of Double), ByVal tamaño_salida As Integer, ByVal gananciaFiltro As Double)
        _coef_num.Clear()
        If numList IsNot Nothing Then
            For i As Integer = 0 To numList.Count - 1
                _coef_num.Add(numList(i))
            Next
        End If
        _coef_den.Clear()
        If denList IsNot Nothing Then
            For i As Integer = 0 To denList.Count - 1
                _coef_den.Add(denList(i))
            Next
        End If
        _ganancia = gananciaFiltro
        salida.size = tamaño_salida
    End Sub
    ''' <summary>
    ''' Same rules as the List overload: Nothing counts as empty.
    ''' </summary>
    Public Sub New(ByVal num() As Double, ByVal den() As Double, ByVal tamaño_salida As Integer, ByVal gananciaFiltro As Double)
        _coef_num.Clear()
        If num IsNot Nothing Then
            For i As Integer = 0 To num.Count - 1
                _coef_num.Add(num(i))
            Next
        End If
        _coef_den.Clear()
        If den IsNot Nothing Then
            For i As Integer = 0 To den.Count - 1
                _coef_den.Add(den(i))
            Next
        End If
        _ganancia = gananciaFiltro
        salida.size = tamaño_salida
    End Sub

#End Region

#Region "propiedades"
    ''' <summary>
    ''' Returns a copy, so changing the returned list does not change the filter. Assign the
    ''' property to change the coefficients.
    ''' </summary>
    Public Property coefNum As List(Of Double)
        Get
            Dim resultado As New List(Of Double)

            For i = 0 To _coef_num.Count - 1
                resultado.Add(_coef_num(i))
            Next
            Return resultado

        End Get
        Set(value As List(Of Double))
            ' The value must not be Nothing, because value.Count is read without a check.
            _coef_num.Clear()
            For i As Integer = 0 To value.Count - 1
                _coef_num.Add(value(i))
            Next
        End Set
    End Property
    Public Property coefDen As List(Of Double)
        Get
            Dim resultado As New List(Of Double)

            For i = 0 To _coef_den.Count - 1
                resultado.Add(_coef_den(i))
            Next
            Return resultado
        End Get
        Set(value As List(Of Double))
            _coef_den.Clear()
            For i As Integer = 0 To value.Count - 1
                _coef_den.Add(value(i))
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

#End Region

#Region "operaciones"

#Region "execute"
    ''' <summary>
    ''' There are two modes. With a negative puntoEntrada (the default), salida is rebuilt from the
    ''' whole of entrada. Otherwise only sample puntoEntrada is filtered and one output is appended.
    ''' The last output computed is returned. Example with b = {0.5, 0.5}, a = {1, -0.9}, ganancia =
    ''' 1 and x = 2, 4: y0 = 0.5*2 = 1, and y1 = 0.5*4 + 0.5*2 + 0.9*1 = 3.9.
    ''' </summary>
    Public Overloads Function execute(ByRef entrada As circularBuffer(Of UInt16), Optional ByVal puntoEntrada As Integer = Integer.MinValue) As Double

        Dim salida_despues_retardo As Double
        Dim dato As Double
        Dim orden As Integer

        orden = OrdenFiltro()

        If puntoEntrada < 0 Then
            'QUEEEEEEE?????
            salida.clear()
            For i As Integer = 0 To entrada.count - 1

                'dato del buffer de entrada antes del filtrado
                If orden < 0 Then
                    ' Order -1 means there are no coefficients: the output equals the input, with
                    ' no gain applied.
                    salida_despues_retardo = entrada(i)
                Else
                    'primero se recupera posición en la cola
                    While salida.count >= salida.size And salida.size > 0
                        salida.removeFirst()
                    End While


                    salida_despues_retardo = 0

                    For filtro_num_indice = 0 To _coef_num.Count - 1
                        ' Terms before the start of entrada count as zero, so the first outputs
                        ' are built from fewer samples.
                        If i < filtro_num_indice Then Exit For
                        '<- movimiento
                        dato = entrada(i - filtro_num_indice)
                        dato *= _coef_num(filtro_num_indice)
                        dato *= _ganancia
                        salida_despues_retardo += dato

                    Next
                    '<- dos movimientos
                    For filtro_den_indice As Integer = 1 To _coef_den.Count - 1
                        ' y[i-k] is read relative to salida.count, where the new output will land
                        ' once salida has been trimmed. The loop stops before index 0.
                        If salida.count < filtro_den_indice Then
                            Exit For
                        End If
                        dato = salida(salida.count - filtro_den_indice)
                        dato *= _coef_den(filtro_den_indice)
                        'La ganancia solo se aplica una vez (en la parte de coeficientes del numerador)
                        salida_despues_retardo -= dato
                    Next
                End If

                ' The output is also appended in pass-through mode, where salida is not trimmed
                ' first.
                salida.add(salida_despues_retardo)
            Next

        Else

            'en relación a la salida, se lleva registro del punto seleccionado para el valor de retardo
            'de la salida
            Dim punto_salida As Integer = salida.count
            ' Clamped to size - 1 because the trim below drops one item when salida is full.
            ' Example: size 10 and count 10 give 9. After the trim the count is 9 and y[n-1] sits
            ' at index 8 = 9 - 1.
            If punto_salida >= salida.size Then punto_salida = salida.size - 1

            ' puntoEntrada must index an existing sample of entrada.
            If orden < 0 Then
                salida_despues_retardo = entrada(puntoEntrada)
            Else
                'primero se recupera posición en la cola
                While salida.count >= salida.size And salida.size > 0
                    salida.removeFirst()
                End While


                salida_despues_retardo = 0

                For filtro_num_indice = 0 To _coef_num.Count - 1
                    ' Terms before index 0 of entrada are skipped, as if they were zero.
                    If puntoEntrada < filtro_num_indice Then Exit For
                    '<- movimiento
                    dato = entrada(puntoEntrada - filtro_num_indice)
                    dato *= _coef_num(filtro_num_indice)
                    dato *= _ganancia
                    salida_despues_retardo += dato

                Next
                '<- dos movimientos
                For filtro_den_indice As Integer = 1 To _coef_den.Count - 1
                    ' y[n-k] is read relative to punto_salida, which is where the new output will
                    ' land.
                    If (punto_salida >= filtro_den_indice And (punto_salida - filtro_den_indice) < salida.count) = False Then
                        Exit For
                    End If
                    dato = salida(punto_salida - filtro_den_indice)
                    dato *= _coef_den(filtro_den_indice)
                    'La ganancia solo se aplica una vez (en la parte de coeficientes del numerador)
                    salida_despues_retardo -= dato
                Next
                salida.add(salida_despues_retardo)
            End If

        End If

Salir_OK:

        Return salida_despues_retardo


    End Function
    ''' <summary>
    ''' Same algorithm as the UInt16 overload, for Int16 input.
    ''' </summary>
    Public Overloads Function execute(ByRef entrada As circularBuffer(Of Int16), Optional ByVal puntoEntrada As Integer = Integer.MinValue) As Double

        Dim salida_despues_retardo As Double
        Dim dato As Double
        Dim orden As Integer

        orden = OrdenFiltro()

        If puntoEntrada < 0 Then
            'QUEEEEEEE?????
            salida.clear()
            For i As Integer = 0 To entrada.count - 1

                'dato del buffer de entrada antes del filtrado
                If orden < 0 Then
                    salida_despues_retardo = entrada(i)
                Else
                    'primero se recupera posición en la cola
                    While salida.count >= salida.size And salida.size > 0
                        salida.removeFirst()
                    End While


                    salida_despues_retardo = 0

                    For filtro_num_indice = 0 To _coef_num.Count - 1
                        If i < filtro_num_indice Then Exit For
                        '<- movimiento
                        dato = entrada(i - filtro_num_indice)
                        dato *= _coef_num(filtro_num_indice)
                        dato *= _ganancia
                        salida_despues_retardo += dato

                    Next
                    '<- dos movimientos
                    For filtro_den_indice As Integer = 1 To _coef_den.Count - 1
                        If salida.count < filtro_den_indice Then
                            Exit For
                        End If
                        dato = salida(salida.count - filtro_den_indice)
                        dato *= _coef_den(filtro_den_indice)
                        'La ganancia solo se aplica una vez (en la parte de coeficientes del numerador)
                        salida_despues_retardo -= dato
                    Next
                End If

                salida.add(salida_despues_retardo)
            Next

        Else

            'en relación a la salida, se lleva registro del punto seleccionado para el valor de retardo
            'de la salida
            Dim punto_salida As Integer = salida.count
            If punto_salida >= salida.size Then punto_salida = salida.size - 1

            If orden < 0 Then
                salida_despues_retardo = entrada(puntoEntrada)
            Else
                'primero se recupera posición en la cola
                While salida.count >= salida.size And salida.size > 0
                    salida.removeFirst()
                End While


                salida_despues_retardo = 0

                For filtro_num_indice = 0 To _coef_num.Count - 1
                    If puntoEntrada < filtro_num_indice Then Exit For
                    '<- movimiento
                    dato = entrada(puntoEntrada - filtro_num_indice)
                    dato *= _coef_num(filtro_num_indice)
                    dato *= _ganancia
                    salida_despues_retardo += dato

                Next
                '<- dos movimientos
                For filtro_den_indice As Integer = 1 To _coef_den.Count - 1
                    If (punto_salida >= filtro_den_indice And (punto_salida - filtro_den_indice) < salida.count) = False Then
                        Exit For
                    End If
                    dato = salida(punto_salida - filtro_den_indice)
                    dato *= _coef_den(filtro_den_indice)
                    'La ganancia solo se aplica una vez (en la parte de coeficientes del numerador)
                    salida_despues_retardo -= dato
                Next
                salida.add(salida_despues_retardo)
            End If

        End If

Salir_OK:

        Return salida_despues_retardo

    End Function
    ''' <summary>
    ''' Same algorithm as the UInt16 overload, for Single input.
    ''' </summary>
    Public Overloads Function execute(ByRef entrada As circularBuffer(Of Single), Optional ByVal puntoEntrada As Integer = Integer.MinValue) As Double

        Dim salida_despues_retardo As Double
        Dim dato As Double
        Dim orden As Integer

        orden = OrdenFiltro()

        If puntoEntrada < 0 Then
            'QUEEEEEEE?????
            salida.clear()
            For i As Integer = 0 To entrada.count - 1

                'dato del buffer de entrada antes del filtrado
                If orden < 0 Then
                    salida_despues_retardo = entrada(i)
                Else
                    'primero se recupera posición en la cola
                    While salida.count >= salida.size And salida.size > 0
                        salida.removeFirst()
                    End While


                    salida_despues_retardo = 0

                    For filtro_num_indice = 0 To _coef_num.Count - 1
                        If i < filtro_num_indice Then Exit For
                        '<- movimiento
                        dato = entrada(i - filtro_num_indice)
                        dato *= _coef_num(filtro_num_indice)
                        dato *= _ganancia
                        salida_despues_retardo += dato

                    Next
                    '<- dos movimientos
                    For filtro_den_indice As Integer = 1 To _coef_den.Count - 1
                        If salida.count < filtro_den_indice Then
                            Exit For
                        End If
                        dato = salida(salida.count - filtro_den_indice)
                        dato *= _coef_den(filtro_den_indice)
                        'La ganancia solo se aplica una vez (en la parte de coeficientes del numerador)
                        salida_despues_retardo -= dato
                    Next
                End If

                salida.add(salida_despues_retardo)
            Next

        Else

            'en relación a la salida, se lleva registro del punto seleccionado para el valor de retardo
            'de la salida
            Dim punto_salida As Integer = salida.count
            If punto_salida >= salida.size Then punto_salida = salida.size - 1

            If orden < 0 Then
                salida_despues_retardo = entrada(puntoEntrada)
            Else
                'primero se recupera posición en la cola
                While salida.count >= salida.size And salida.size > 0
                    salida.removeFirst()
                End While


                salida_despues_retardo = 0

                For filtro_num_indice = 0 To _coef_num.Count - 1
                    If puntoEntrada < filtro_num_indice Then Exit For
                    '<- movimiento
                    dato = entrada(puntoEntrada - filtro_num_indice)
                    dato *= _coef_num(filtro_num_indice)
                    dato *= _ganancia
                    salida_despues_retardo += dato

                Next
                '<- dos movimientos
                For filtro_den_indice As Integer = 1 To _coef_den.Count - 1
                    If (punto_salida >= filtro_den_indice And (punto_salida - filtro_den_indice) < salida.count) = False Then
                        Exit For
                    End If
                    dato = salida(punto_salida - filtro_den_indice)
                    dato *= _coef_den(filtro_den_indice)
                    'La ganancia solo se aplica una vez (en la parte de coeficientes del numerador)
                    salida_despues_retardo -= dato
                Next
                salida.add(salida_despues_retardo)
            End If

        End If

Salir_OK:

        Return salida_despues_retardo

    End Function
    ''' <summary>
    ''' Same algorithm as the UInt16 overload, for Double input.
    ''' </summary>
    Public Overloads Function execute(ByRef entrada As circularBuffer(Of Double), Optional ByVal puntoEntrada As Integer = Integer.MinValue) As Double

        Dim salida_despues_retardo As Double
        Dim dato As Double
        Dim orden As Integer

        orden = OrdenFiltro()

        If puntoEntrada < 0 Then

            'QUEEEEEEE?????
            salida.clear()
            For i As Integer = 0 To entrada.count - 1

                'dato del buffer de entrada antes del filtrado
                If orden < 0 Then
                    salida_despues_retardo = entrada(i)
                Else
                    'primero se recupera posición en la cola
                    While salida.count >= salida.size And salida.size > 0
                        salida.removeFirst()
                    End While


                    salida_despues_retardo = 0

                    For filtro_num_indice = 0 To _coef_num.Count - 1
                        If i < filtro_num_indice Then Exit For
                        '<- movimiento
                        dato = entrada(i - filtro_num_indice)
                        dato *= _coef_num(filtro_num_indice)
                        dato *= _ganancia
                        salida_despues_retardo += dato

                    Next
                    '<- dos movimientos
                    For filtro_den_indice As Integer = 1 To _coef_den.Count - 1
                        If salida.count < filtro_den_indice Then
                            Exit For
                        End If
                        dato = salida(salida.count - filtro_den_indice)
                        dato *= _coef_den(filtro_den_indice)
                        'La ganancia solo se aplica una vez (en la parte de coeficientes del numerador)
                        salida_despues_retardo -= dato
                    Next
                End If

                salida.add(salida_despues_retardo)
            Next

        Else

            'en relación a la salida, se lleva registro del punto seleccionado para el valor de retardo
            'de la salida
            Dim punto_salida As Integer = salida.count
            If punto_salida >= salida.size Then punto_salida = salida.size - 1

            If orden < 0 Then
                salida_despues_retardo = entrada(puntoEntrada)
            Else
                'primero se recupera posición en la cola
                While salida.count >= salida.size And salida.size > 0
                    salida.removeFirst()
                End While


                salida_despues_retardo = 0

                For filtro_num_indice = 0 To _coef_num.Count - 1
                    If puntoEntrada < filtro_num_indice Then Exit For
                    '<- movimiento
                    dato = entrada(puntoEntrada - filtro_num_indice)
                    dato *= _coef_num(filtro_num_indice)
                    dato *= _ganancia
                    salida_despues_retardo += dato

                Next
                '<- dos movimientos
                For filtro_den_indice As Integer = 1 To _coef_den.Count - 1
                    If (punto_salida >= filtro_den_indice And (punto_salida - filtro_den_indice) < salida.count) = False Then
                        Exit For
                    End If
                    dato = salida(punto_salida - filtro_den_indice)
                    dato *= _coef_den(filtro_den_indice)
                    'La ganancia solo se aplica una vez (en la parte de coeficientes del numerador)
                    salida_despues_retardo -= dato
                Next
                salida.add(salida_despues_retardo)
            End If

        End If

Salir_OK:

        Return salida_despues_retardo

    End Function

#End Region

    ''' <summary>
    ''' The order is the length of the longer coefficient list minus one. It is -1 when both lists
    ''' are empty, which execute treats as pass-through.
    ''' </summary>
    Public Function OrdenFiltro() As Integer
        If _coef_num.Count > _coef_den.Count Then
            Return _coef_num.Count - 1
        End If

        Return _coef_den.Count - 1

    End Function

#End Region

End Class
