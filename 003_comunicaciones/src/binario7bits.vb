''' <summary>
''' 7-bit binary framing runs from 0x82 to 0x83. The checksum is masked to 7 bits, so it can never
''' be read as a start, end or break byte.
''' </summary>
Public Class binario7bits
    Inherits Protocol
    Public Overrides ReadOnly Property protocolo As PROTOCOLOS
        Get
            Return PROTOCOLOS._binario7bits
        End Get
    End Property

    Protected Friend _startByte As Byte = &H82
    Public ReadOnly Property startByte As Byte
        Get
            Return _startByte
        End Get
    End Property

    Protected Friend _endByte As Byte = &H83
    Public ReadOnly Property endByte As Byte
        Get
            Return _endByte
        End Get
    End Property

    ''' <summary>
    ''' In procesaPaqueteRecibido the variable data for an address runs until this byte.
    ''' </summary>
    Protected Friend _breakByte As Byte = &H80
    Public ReadOnly Property breakByte As Byte
        Get
            Return _breakByte
        End Get
    End Property

    Private _modelo As String = ""
    Private _letra_modelo As Byte = 0
    Private _numero_modelo As Byte = 0

    ''' <summary>
    ''' inicializa el protocolo Binario7bits
    ''' </summary>
    ''' <param name="letra_modelo"></param>
    ''' <param name="numero_modelo"></param>
    ''' <remarks></remarks>
    Public Sub New(letra_modelo As String, numero_modelo As String)
        Me._letra_modelo = Asc(letra_modelo)
        Me._numero_modelo = Asc(numero_modelo)
        _modelo = letra_modelo & numero_modelo
    End Sub

    Protected Overrides Sub initProtocolData()
        Me._rxMachineState = RX_MACHINE_STATES.WAITING_FOR_START
    End Sub

    Protected Friend Enum RX_MACHINE_STATES As Byte
        WAITING_FOR_START
        RECEIVING_DATA
    End Enum
    Private _rxMachineState As RX_MACHINE_STATES = RX_MACHINE_STATES.WAITING_FOR_START


    Private frameData As New List(Of Byte)
    ''' <summary>
    ''' Only the first cantidad bytes are read, and the state persists between calls. Bytes that
    ''' arrive outside a frame are dropped.
    ''' </summary>
    Public Overrides Function processNewData(rxBuffer() As Byte, cantidad As Integer) As processNewData_results
        '¿hay datos en en buffer circular?
        '¿hay frame?
        '   SI-> pasar bytes a una lista
        '           ¿checksum correcto?
        '               SI->pasar frame a la siguiente capa
        '               NO->informar que el checksum está mal
        'buscar el primer byte de comienzo de frame


        'buscar el byte de fin del frame recibido
        'pasar los bytes a la variable de debug
        'calcular checksum
        'si el checksum está mal, informarlo en el debug
        Dim i As Integer
        For i = 0 To cantidad - 1
            ' The start byte is tested before the state, so a start byte inside a frame throws
            ' away the partial frame and begins again.
            If rxBuffer(i) = Me._startByte Then
                'comienzo de una trama aquí volver a poner a cero el buffer de entrada
                Me.frameData.Clear()
                Me.frameData.Add(rxBuffer(i))
                Me._rxMachineState = RX_MACHINE_STATES.RECEIVING_DATA
            Else

                Select Case Me._rxMachineState
                    Case RX_MACHINE_STATES.RECEIVING_DATA
                        Me.frameData.Add(rxBuffer(i))
                        If rxBuffer(i) = Me._endByte Then
                            ' The state is reset before the events fire, so a later start byte in
                            ' this buffer is handled normally.
                            Me._rxMachineState = RX_MACHINE_STATES.WAITING_FOR_START

                            If Me.revisaChecksum Then
                                ' ToArray hands the handler a copy that is unaffected by the next
                                ' Clear.
                                Me.sendNewDataAvailableEvent(Me.frameData.ToArray)
                            Else
                                Me.sendChecksumErrorEvent()
                            End If

                            'fin de la frame

                        End If
                End Select
            End If
        Next

        Return processNewData_results.OK
    End Function


    ''' <summary>
    ''' Expects the layout [start, ..., checksum, end]. It sums every byte except the last two,
    ''' start byte included, and compares the result with the byte before the end. For example 0x82
    ''' + 0x41 + 0x31 + 0x52 = 0x146, which wraps to 0x46, so 0x46 must precede 0x83.
    ''' </summary>
    Private Function revisaChecksum() As Boolean
        Dim sumaCheckSum As UInt16 = 0
        Dim resultado As Boolean
        ' A frame of only start and end skips the loop, and then 0 is compared with 0x82, so the
        ' check fails.
        For j As Int16 = 0 To (Me.frameData.Count - 3)
            sumaCheckSum += Me.frameData(j)
            Do While sumaCheckSum > 255
                sumaCheckSum -= 256
            Loop
        Next
        sumaCheckSum = sumaCheckSum And &H7F
        If sumaCheckSum = Me.frameData(Me.frameData.Count - 2) Then
            resultado = True
        Else
            resultado = False
        End If
        Return resultado
    End Function

    ''' <summary>
    ''' Same rule as revisaChecksum. The start byte is already in lista, so frames built here pass
    ''' the receiver's check.
    ''' </summary>
    Private Function calculaChecksum(ByRef lista As List(Of Byte)) As Byte
        Dim suma As Int16 = 0
        For i As Integer = 0 To lista.Count - 1
            suma += lista(i)
            Do While suma > 255
                suma -= 256
            Loop
        Next
        Return suma And &H7F
    End Function

    ''' <summary>
    ''' Reads one byte and advances i by 1.
    ''' </summary>
    Public Shared Function extraeBIT(ByRef buffer As Byte(), ByRef i As Int16) As Byte
        Dim valor As Byte
        valor = buffer(i)
        i += 1
        Return valor
    End Function

    ''' <summary>
    ''' b0*128 + b1, for example 0x01, 0x05 gives 133. Advances i by 2.
    ''' </summary>
    Public Shared Function extraeBYTE(ByRef buffer As Byte(), ByRef i As Int16) As UInt16
        Dim temp As Single = buffer(i) * 128
        Dim temp2 As Single = buffer(i + 1)
        Dim valor As Single = temp + temp2
        i += 2
        Return valor
    End Function
    ''' <summary>
    ''' b0*256 + b1, for example 0x0F, 0xFF gives 4095. Advances i by 2.
    ''' </summary>
    Public Shared Function extrae12bits(ByRef buffer As Byte(), ByRef i As Int16) As UInt16
        Dim temp As Int16 = buffer(i) * 256
        Dim temp2 As Int16 = buffer(i + 1)
        Dim valor As Int16
        valor = temp + temp2
        i += 2
        Return valor
    End Function

    ''' <summary>
    ''' b0*16384 + b1*128 + b2, for example 0x01, 0x00, 0x02 gives 16386. Advances i by 3.
    ''' </summary>
    Public Shared Function extraeUSHORT(ByRef buffer As Byte(), ByRef i As Int16) As UInt16
        Dim temp As UInt16 = buffer(i) * 16384
        Dim temp2 As UInt16 = buffer(i + 1)
        temp2 = temp2 * 128
        Dim temp3 As UInt16 = buffer(i + 2)
        Dim valor As UInt16 = temp + temp2 + temp3
        i += 3
        Return valor
    End Function

    Public Delegate Function procesaVariables_Delegate(ByRef data() As Byte, ByRef index As UInt16, ByRef address As Byte) As Boolean
    ''' <summary>
    ''' data(0) is the start byte, and data(1) and data(2) must match the model, compared
    ''' case-sensitively. A 'W' and an address byte with its top bit cleared follow from index 3.
    ''' With no delegate it returns False.
    ''' </summary>
    Public Function procesaPaqueteRecibido(ByRef data As Byte(), procesaVariables As procesaVariables_Delegate) As Boolean
        'W00, >I000, >I001, …. >I009, A, PP, cs 
        'PP -> pares de bytes (velocidad) partido por cada punto de velocidad
        'xx: 0…99
        'yy:  0...09
        Dim addr As String = Chr(data(1)) & Chr(data(2))

        Dim ok As Boolean = False
        If addr = Me._modelo Then
            Dim i As UInt16 = 3

            ' The checksum and end byte are never read as a 'W' group.
            Do While i < data.Length - 2 AndAlso Chr(data(i)) = "W"c
                Dim address As Byte = data(i + 1) And &H7F
                i += 2
                If procesaVariables Is Nothing Then
                    Exit Do
                End If

                ' The delegate must move index past the bytes it reads. If it returns True without
                ' moving, this loop never ends. data must contain a break byte.
                Do While data(i) <> Me._breakByte
                    ' A False from the delegate stops processing and returns whether an earlier
                    ' call had succeeded.
                    If Not procesaVariables(data, i, address) Then
                        Return ok
                    Else
                        ok = True
                    End If
                Loop
                i += 1 ' salta el breakByte

            Loop

            Return ok
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Parameters must stay below 0x80. Otherwise the receiver could take one for a start byte and
    ''' restart, or for an end byte and stop early.
    ''' </summary>
    Public Overridable Function sendDataRequest(Optional params As Byte() = Nothing) As List(Of Byte)
        Dim lista As New List(Of Byte)
        ''' 82h, M, M, D, A, [PP{, PP}], checksum, 83h 
        '   1   1  1  1  1    0...n       1         1

        lista.Add(Me._startByte)                                    'Comienzo
        lista.Add(Me._letra_modelo)                                 'Letra modelo
        lista.Add(Me._numero_modelo)                                'Número modelo

        lista.Add(Asc("R"))                                         'Comando
        'parámetros
        If params IsNot Nothing Then
            For i As Integer = 0 To params.Count - 1
                lista.Add(params(i))                                'Parámetro 1
            Next
        End If

        lista.Add(Me.calculaChecksum(lista))                        'Checksum

        lista.Add(Me._endByte)                                      'End
        Return lista
    End Function
    ''' <summary>
    ''' 0x82, model, 'A', checksum, 0x83, with no parameters. This only builds bytes and does not
    ''' send them.
    ''' </summary>
    Public Function sendAck() As List(Of Byte)
        Dim lista As New List(Of Byte)
        ''' 82h, M, M, D, A, checksum, 83h 
        '	  1	  1	 1 1  1	  1	 1

        lista.Add(Me._startByte)                                    'Comienzo
        lista.Add(Me._letra_modelo)                                 'Letra modelo
        lista.Add(Me._numero_modelo)                                'Número modelo
        lista.Add(Asc("A"))                                         'Comando
        lista.Add(Me.calculaChecksum(lista))                        'Checksum
        lista.Add(Me._endByte)                                      'End
        Return lista
    End Function
    ''' <summary>
    ''' Same layout as sendAck with command 'N'.
    ''' </summary>
    Public Function sendNack() As List(Of Byte)
        Dim lista As New List(Of Byte)
        ''' 82h, M, M, D, A, checksum, 83h 
        '	  1	  1	 1 1  1	  1	 1

        lista.Add(Me._startByte)                                    'Comienzo
        lista.Add(Me._letra_modelo)                                 'Letra modelo
        lista.Add(Me._numero_modelo)                                'Número modelo
        lista.Add(Asc("N"))                                         'Comando
        lista.Add(Me.calculaChecksum(lista))                        'Checksum
        lista.Add(Me._endByte)                                      'End
        Return lista
    End Function

End Class
