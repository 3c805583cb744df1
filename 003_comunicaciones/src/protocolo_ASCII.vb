''' <summary>
''' ASCII framing has no start byte. The first byte received while waiting opens a frame, and the
''' first endByte after it closes the frame.
''' </summary>
Public Class protocolo_ascii
    Inherits Protocol

    Public Overrides ReadOnly Property protocolo As PROTOCOLOS
        Get
            Return PROTOCOLOS._ascii
        End Get
    End Property

    ''' <summary>
    ''' Line feed (0x0A) ends every ASCII frame. It stays in the frame bytes that are passed on.
    ''' </summary>
    Protected Friend _endByte As Byte = &HA
    Public ReadOnly Property endByte As Byte
        Get
            Return _endByte
        End Get
    End Property

    Private _modelo As String = ""
    Private _letra_modelo As Byte = 0
    Private _numero_modelo As Byte = 0

    ''' <summary>
    ''' protocolo ASCII
    ''' </summary>
    ''' <param name="letra_modelo">letra modelo</param>
    ''' <param name="numero_modelo">numero modelo</param>
    ''' <remarks></remarks>
    Public Sub New(letra_modelo As String, numero_modelo As String)
        ' Asc uses the first character of each string. These two bytes open every frame this class
        ' builds.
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
    ''' Only the first cantidad bytes of rxBuffer are read. The state and frameData persist between
    ''' calls, so a frame split across several reads is joined back together.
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
            Select Case Me._rxMachineState
                ' Any byte opens a frame here, even endByte, because endByte is only tested from
                ' the second byte on. The shortest frame is therefore two bytes.
                Case RX_MACHINE_STATES.WAITING_FOR_START
                    'comienzo de una trama, volver a poner a cero el buffer de entrada
                    Me.frameData.Clear()
                    Me.frameData.Add(rxBuffer(i))
                    Me._rxMachineState = RX_MACHINE_STATES.RECEIVING_DATA
                Case RX_MACHINE_STATES.RECEIVING_DATA
                    Me.frameData.Add(rxBuffer(i))
                    If rxBuffer(i) = Me._endByte Then
                        ' The state returns to waiting before the events fire, so the next byte in
                        ' this same buffer opens a new frame.
                        Me._rxMachineState = RX_MACHINE_STATES.WAITING_FOR_START

                        If Me.revisaChecksum Then
                            ' ToArray gives the handler its own copy, so clearing frameData for
                            ' the next frame does not change what the handler holds.
                            Me.sendNewDataAvailableEvent(Me.frameData.ToArray)
                        Else
                            Me.sendChecksumErrorEvent()
                        End If

                        'fin de la frame

                    End If
                Case Else

            End Select

        Next

        Return processNewData_results.OK
    End Function
    Private Function revisaChecksum() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Sum of all bytes modulo 256, keeping the low 7 bits. For example 'A'(0x41) + '1'(0x31) +
    ''' 'R'(0x52) = 0xC4, and 0xC4 And 0x7F = 0x44.
    ''' </summary>
    Private Function calculaChecksum(ByRef lista As List(Of Byte)) As Byte
        Dim suma As Int16 = 0
        For i As Integer = 0 To lista.Count - 1
            suma += lista(i)
            ' After each add the sum is at most 510, so this loop runs at most once and brings it
            ' back to 0..255.
            Do While suma > 255
                suma -= 256
            Loop
        Next
        Return suma And &H7F
    End Function

    ''' <summary>
    ''' Reads one byte at i and moves i past it, so successive extrae calls walk the buffer with one
    ''' shared index.
    ''' </summary>
    Public Shared Function extraeBIT(ByRef buffer As Byte(), ByRef i As Int16) As Byte
        Dim valor As Byte
        valor = buffer(i)
        i += 1
        Return valor
    End Function

    ''' <summary>
    ''' Two 7-bit bytes, high byte first: b0*128 + b1. For example 0x01, 0x05 gives 133. Advances i
    ''' by 2.
    ''' </summary>
    Public Shared Function extraeBYTE(ByRef buffer As Byte(), ByRef i As Int16) As UInt16
        Dim temp As Single = buffer(i) * 128
        Dim temp2 As Single = buffer(i + 1)
        Dim valor As Single = temp + temp2
        i += 2
        Return valor
    End Function

    ''' <summary>
    ''' Two bytes, high byte first: b0*256 + b1. For example 0x0F, 0xFF gives 4095. Advances i by 2.
    ''' </summary>
    Public Shared Function extrae12bits(ByRef buffer As Byte(), ByRef i As Int16) As UInt16
        Dim temp As Int16 = buffer(i) * 256
        Dim temp2 As Int16 = buffer(i + 1)
        Dim valor As Int16 = temp + temp2
        i += 2
        Return valor
    End Function

    ''' <summary>
    ''' Three 7-bit bytes, high byte first: b0*16384 + b1*128 + b2. For example 0x01, 0x00, 0x02
    ''' gives 16386. Advances i by 3.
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
    Public Function procesaPaqueteRecibido(ByRef data As Byte(), procesaVariables As procesaVariables_Delegate) As Boolean

        Return True
    End Function

    ''' <summary>
    ''' Builds model letter, model number, 'R', params, checksum, endByte. The checksum covers every
    ''' byte before it. Parameter bytes must not equal endByte, because the receiver ends the frame
    ''' at the first one.
    ''' </summary>
    Public Overridable Function sendDataRequest(Optional params As Byte() = Nothing) As List(Of Byte)
        Dim lista As New List(Of Byte)
        'M, M, C, [PP], cs, FIN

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
    ''' Same layout with command 'A' and no parameters. This only builds the bytes; sending them is
    ''' up to the caller.
    ''' </summary>
    Public Function sendAck() As List(Of Byte)
        Dim lista As New List(Of Byte)
        'M, M, C, cs, FIN
        lista.Add(Me._letra_modelo)                                 'Letra modelo
        lista.Add(Me._numero_modelo)                                'Número modelo
        lista.Add(Asc("A"))                                         'Comando
        lista.Add(Me.calculaChecksum(lista))                        'Checksum
        lista.Add(Me._endByte)                                      'End
        Return lista
    End Function
    ''' <summary>
    ''' Same layout with command 'N'.
    ''' </summary>
    Public Function sendNack() As List(Of Byte)
        Dim lista As New List(Of Byte)
        'M, M, C, cs, FIN
        lista.Add(Me._letra_modelo)                                 'Letra modelo
        lista.Add(Me._numero_modelo)                                'Número modelo
        lista.Add(Asc("N"))                                         'Comando
        lista.Add(Me.calculaChecksum(lista))                        'Checksum
        lista.Add(Me._endByte)                                      'End
        Return lista
    End Function

End Class
