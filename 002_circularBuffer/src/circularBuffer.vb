''' <summary>
''' Fixed-size ring buffer. add writes at _index and advances it; once count reaches size, each add
''' overwrites the oldest sample. Logical index 0 is always the oldest stored sample.
''' </summary>
Public Class circularBuffer(Of T)


#Region "campos"

    Protected Friend Const DEFAULT_SIZE As Integer = 1000
    Public buffer As T()

    Protected Friend _count As Integer = 0
    Private tipoDeDato As String = ""
    Protected _size As UInteger = 0
    Protected _index As UInteger = 0

    Protected Friend _max As T
    Protected Friend _min As T
    Protected Friend _maxPrev As T
    Protected Friend _minPrev As T

#End Region

#Region "new"

    Public Sub New()
        myNew(DEFAULT_SIZE)
    End Sub

    Public Sub New(tamaño As UInteger)
        myNew(tamaño)
    End Sub

    Private Sub myNew(ByVal tamaño As UInteger)
        'si no se indica el tamaño del buffer circular
        'se establece el tamaño por defecto
        If tamaño <= 0 Then
            ' tamaño is unsigned, so only zero reaches this default.
            tamaño = DEFAULT_SIZE

        End If
        ' _size starts at 0, so this first assignment always allocates the array.
        size = tamaño

        tipoDeDato = GetType(T).FullName
        clear()
        reset_MaxMin(True)

    End Sub

#End Region


#Region "propiedades"
    ''' <summary>
    ''' cuando se cambia el tamaño se pierden todos los datos
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property size As UInteger
        Get
            Return _size
        End Get
        Set(ByVal value As UInteger)
            If value <> _size Then
                _size = value
                ' ReDim without Preserve allocates a new array of default values, so all stored
                ' samples are lost.
                ReDim buffer(0 To (_size - 1))
                _index = 0
                _count = 0
                'podemos seguir usando la propiedad count para
                'ver cuantos elementos tiene el array.
            End If
        End Set
    End Property
    ''' <summary>
    ''' devuelve el numero de elementos en el buffer
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property count As Integer
        Get
            Return _count
        End Get
    End Property

    Public Property last_item As T
        Get
            If count > 0 Then
                ' count - 1 is the newest sample. With an empty buffer the getter returns the
                ' default of T and the setter does nothing.
                Return Item(count - 1)
            End If
            Return Nothing
        End Get
        Set(value As T)
            If count > 0 Then
                Me(count - 1) = value
            End If

        End Set
    End Property



    ''' <summary>
    ''' devuelve el elemento de la posicio indicada
    ''' </summary>
    ''' <param name="indice"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Default Public Overridable Property item(ByVal indice As UInteger) As T
        Get
            ' The physical slot of the oldest sample is _index - _count, wrapped into 0 to size -
            ' 1. id is Integer so the subtraction may go negative before the wrap. Example: size
            ' 5, count 5, _index 2: oldest at slot 2, indice 4 maps to 6 - 5 = 1.
            Dim id As Integer = _index
            'el punto en el ciclo donde esta el primer elemento
            id = (id - _count)
            If id < 0 Then
                id = id + _size
            End If
            'añadimos el indice del elemento a buscar
            id = (id + indice)
            If id >= _size Then
                id = id - _size
            End If
            Return buffer(id)
        End Get
        Set(value As T)
            ' Same mapping as the getter; indice is not checked against count.
            Dim id As Integer = _index
            'el punto en el ciclo donde esta el primer elemento
            id = (id - _count)
            If id < 0 Then
                id = id + _size
            End If
            'añadimos el indice del elemento a buscar
            id = (id + indice)
            If id >= _size Then
                id = id - _size
            End If
            buffer(id) = value

        End Set
    End Property

#End Region


#Region "metodos"

    ''' <summary>
    ''' Only the counters are reset; the array keeps its old values until they are overwritten.
    ''' </summary>
    Public Sub clear()
        _count = 0
        _index = 0
        reset_MaxMin()

    End Sub

    Public Sub add(ByVal item As T)
        buffer(_index) = item
        _index += 1
        If _index = _size Then
            _index = 0

        End If

        ' Once full, count stays at size while _index keeps cycling.
        If _count < _size Then
            _count += 1
        End If

    End Sub

    Public Sub addRange(ByVal items As T())
        For Each item As T In items
            add(item)
        Next

    End Sub

    Public Sub removeFirst()

        ' The oldest position is derived from _index - _count, so lowering count moves the logical
        ' start forward one slot without touching the array.
        _count -= 1
        'si se ha quedado vacio
        'reseteamos las cotas max y min
        If _count = 0 Then reset_MaxMin(True)


    End Sub

    Public Sub copyTo(ByRef destFIFO As circularBuffer(Of T))

        ' Copies the whole physical array, so destFIFO.buffer must hold at least size elements or
        ' Array.Copy throws. The destination's own size is not changed.
        Array.Copy(Me.buffer, destFIFO.buffer, Me.size)
        'con esto ya están todos los datos en el array. pero 
        'nos quedará pendiente los dos parámetros _count y _index
        With destFIFO
            ._count = Me._count
            ._index = Me._index

        End With
    End Sub


    Public Sub copyTo(ByVal index As UInteger, ByRef destBuffer As Array, ByVal destIndex As UInteger, ByVal count As Integer)
        Dim id As Integer = _index
        'el punto en el ciclo donde esta el primer elemento
        id = (id - _count)
        If id < 0 Then
            id = id + _size
        End If

        'añadimos el indice del elemento a buscar
        id = (id + index)
        If id >= _size Then
            id = id - _size
        End If
        'con count nos indica el numero de elementos a copiar: ncopiar.
        'con id el el indice donde empieza la copia
        'es decir los elementos de [ind:ind+ncopiar]
        If count >= _size Then
            Array.Copy(Me.buffer, id, destBuffer, destIndex, Me._size - id)
            Array.Copy(Me.buffer, 0, destBuffer, (destIndex + Me._size - id), (count - Me._size + id))

        Else

            ' GetUpperBound(0) is size - 1. Example: size 10, id 7, count 5: 12 > 9, so 3 items
            ' come from slots 7 to 9 and 2 from slots 0 to 1. When count + id equals size the
            ' second copy has length 0.
            If count + id > buffer.GetUpperBound(0) Then
                Array.Copy(Me.buffer, id, destBuffer, destIndex, Me._size - id)
                Array.Copy(Me.buffer, 0, destBuffer, (destIndex + Me._size - id), (count - Me._size + id))

            Else
                Array.Copy(Me.buffer, id, destBuffer, destIndex, count)

            End If

        End If

    End Sub

    Public Function toArray() As T()
        ' With count 0 the bounds are 0 To -1, giving an empty array.
        Dim matriz(0 To (_count - 1)) As T
        Dim id As Integer = _index

        'el punto en el ciclo donde esta el primer elemento
        id = (id - _count)
        If id < 0 Then
            id = id + _size
        End If
        If id >= _size Then
            id = id - _size
        End If

        ' When the samples run past the end of the array the copy is split: size 5, _index 2
        ' copies slots 2 to 4 and then 0 to 1.
        If count + id >= _size Then
            Array.Copy(Me.buffer, id, matriz, 0, Me._size - id)
            Array.Copy(Me.buffer, 0, matriz, (Me._size - id), (count - Me._size + id))

        Else
            Array.Copy(Me.buffer, id, matriz, 0, count)

        End If
        Return matriz

    End Function

    ''' <summary>
    ''' No ejecuta normas. se limita a devolver el valor actual del maximo
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property max As T
        Get
            Return _max
        End Get
        Set(ByVal value As T)
            _max = value
        End Set
    End Property

    ''' <summary>
    ''' No ejecuta normas. se limita a devolver el valor actual del minimo
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property min As T
        Get
            Return _min
        End Get
        Set(ByVal value As T)
            _min = value
        End Set
    End Property

    ''' <summary>
    ''' No ejecuta normas. se limita a devolver el valor anterior del maximo
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property maxPrev As T
        Get
            Return _maxPrev
        End Get

    End Property

    ''' <summary>
    ''' No ejecuta normas. se limita a devolver el valor anterior del minimo
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property minPrev As T
        Get
            Return _minPrev
        End Get

    End Property

    ''' <summary>
    ''' añade el item al final y actualiza el maximo y minimo
    ''' </summary>
    ''' <param name="valor"></param>
    ''' <remarks></remarks>
    Public Overridable Sub addItem_MaxMin(ByVal valor As T)
        ' In this class only add is called; max and min stay unchanged unless an override
        ' maintains them.
        add(valor)


    End Sub

    ''' <summary>
    ''' añade un grupo de elementos al final y actualiza max y min
    ''' </summary>
    ''' <param name="items"></param>
    ''' <remarks></remarks>
    Public Sub addRange_MaxMin(ByVal items As T())
        For Each item As T In items
            addItem_MaxMin(item)
        Next
    End Sub

    Public Overridable Sub reset_MaxMin(Optional ByVal resetPreviousAlso As Boolean = False)

        ' Saves the current max and min as the previous values; the current ones are not changed
        ' here.
        _minPrev = _min
        _maxPrev = _max

    End Sub

#End Region


End Class
