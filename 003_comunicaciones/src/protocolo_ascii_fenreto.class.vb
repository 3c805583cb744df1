''' <summary>
''' Builds and parses an ASCII framed protocol: each frame is ':', two hex digits each for sender
''' id, receiver id and tick, a two-letter command, ';'-separated fields, a two-digit hex checksum
''' and a line feed. The send methods put a command into a byte list, and formatPaquet wraps it into
''' that frame and returns it for the caller to transmit. Incoming bytes go through processNewData,
''' which assembles frames across calls and hands each complete one to the base-class event.
''' procesaPaqueteRecibido then decodes a frame by command and raises the matching variable or
''' memory event.
''' </summary>
Public Class protocolo_ascii_fenreto
        Inherits Protocol

#Region "enums"
        Protected Friend Enum RX_MACHINE_STATES As Byte
            WAITING_FOR_START = &H0
            RECEIVING_DATA = &H1
        End Enum


    Public Enum memory_results As Byte
        MEMORY_RESULT_OK = &H0
        MEMORY_RESULT_ERROR = &H80
        MEMORY_RESULT_ERROR_BUSY = &H81
    End Enum


    Public Enum memory_erase_results As Byte
        MEMORY_ERASE_RESULT_OK = &H0
        MEMORY_ERASE_RESULT_IN_PROGRESS = &H1
        MEMORY_ERASE_RESULT_ERROR = &H80
        MEMORY_ERASE_RESULT_ERROR_BUSY = &H81
    End Enum
#End Region

#Region "delegates"
    Public Delegate Sub newVarValueEventHandler(ByVal var As String, ByVal value As String)
    Public Delegate Sub memWrittenEventHandler(ByVal memId As UShort, startAddress As ULong, value() As Byte)
    Public Delegate Sub memErase_respEventHandler(memId As UShort, startAddress As ULong, mode As UShort, result As memory_erase_results)
    Public Delegate Sub newMemValueEventHandler(memId As UShort, startAddress As ULong, value() As Byte)
    Public Delegate Function procesaVariables_Delegate(ByRef data() As Byte, ByRef index As UShort, ByRef address As Byte) As Boolean
#End Region


#Region "events"
    Public Event newVarValue As newVarValueEventHandler
    Public Event newMemValue As newMemValueEventHandler
    Public Event memWritten As memWrittenEventHandler
    Public Event memErase_resp As memErase_respEventHandler
#End Region

#Region "variables"
    ''' <summary>
    ''' These three bytes delimit frames and fields in both directions: processNewData and
    ''' formatPaquet use the start and end bytes, and the builders and extrae_campos use the
    ''' separator.
    ''' </summary>
    Protected Friend _startByte As Byte = Asc(":")
    Protected Friend _endByte As Byte = &HA
    Protected Friend _separadorByte As Byte = Asc(";")

    ''' <summary>
    ''' Sent as two hex digits, and formatPaquet wraps it to the range 0-255.
    ''' </summary>
    Private _tx_tick As UShort = 0 'tick incremental para asociar a cada paquete enviado y poder tener un log de paquetes
    Private _idFrom As Byte = 1
    Private _version As New Version(0, 0, 0)
#End Region

#Region "properties"
    Public Overrides ReadOnly Property protocolo As PROTOCOLOS
        Get
            Return PROTOCOLOS._ascii_fenreto
        End Get
    End Property

    Public ReadOnly Property startByte As Byte
        Get
            Return _startByte
        End Get
    End Property

    Public ReadOnly Property endByte As Byte
        Get

            Return _endByte
        End Get
    End Property

    Public ReadOnly Property separadorByte As Byte
        Get
            Return _separadorByte
        End Get
    End Property

    Public ReadOnly Property tx_tick As UShort
        Get
            Return _tx_tick
        End Get
    End Property

    Public Property idFrom As Byte
        Get
            Return _idFrom
        End Get
        Set(value As Byte)
            _idFrom = value
        End Set
    End Property

    Public ReadOnly Property version As Version
        Get
            Return _version
        End Get
    End Property


#End Region

#Region "private methods"
    Protected Overrides Sub initProtocolData()
        _rxMachineState = RX_MACHINE_STATES.WAITING_FOR_START
    End Sub

    ''' <summary>
    ''' The receive state and the partial frame persist between calls, so a frame split across
    ''' several port reads is still assembled.
    ''' </summary>
    Dim _rxMachineState As RX_MACHINE_STATES = RX_MACHINE_STATES.WAITING_FOR_START
    Dim frameData As New List(Of Byte)
    ''' <summary>
    ''' Results come out only through the base-class new-data and checksum-error events; the return
    ''' value is OK on every call.
    ''' </summary>
    Public Overrides Function processNewData(ByVal rxBuffer() As Byte, ByVal cantidad As Integer) As processNewData_results
        For i = 0 To cantidad - 1
            ' Stops at the end of the array even when cantidad is larger than it.
            If i > rxBuffer.GetUpperBound(0) Then
                Exit For
            End If

            ' A start byte always begins a new frame and discards any partial one, so bytes before
            ' it or from a broken frame are dropped; the stored frame keeps both the start and end
            ' bytes.
            If rxBuffer(i) = _startByte Then    'vino un startByte
                frameData.Clear()
                frameData.Add(rxBuffer(i))
                _rxMachineState = RX_MACHINE_STATES.RECEIVING_DATA
            Else
                Select Case _rxMachineState
                    Case RX_MACHINE_STATES.RECEIVING_DATA
                        frameData.Add(rxBuffer(i))
                        If rxBuffer(i) = _endByte Then  'es el último byte del frame
                            _rxMachineState = RX_MACHINE_STATES.WAITING_FOR_START
                            ' revisaChecksum returns True for every frame, so each frame that
                            ' reaches the end byte goes to the new-data event.
                            If revisaChecksum() Then
                                sendNewDataAvailableEvent(frameData.ToArray)
                            Else
                                sendChecksumErrorEvent()
                            End If
                        End If
                    Case Else

                End Select
            End If
        Next

        Return processNewData_results.OK
    End Function

    Private Function revisaChecksum() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Sums the bytes modulo 256: the Short total drops 256 whenever it passes 255, so bytes
    ''' summing to 300 give 44. formatPaquet calls it before inserting the start byte, so the
    ''' checksum covers ids, tick, command and fields but not ':'.
    ''' </summary>
    Private Function calculaChecksum(ByRef lista As List(Of Byte)) As Byte
        Dim chksum As Short = 0
        For i As Integer = 0 To lista.Count - 1
            chksum += lista(i)
            While chksum > 255
                chksum -= 256
            End While
        Next
        Return chksum
    End Function

    ''' <summary>
    ''' Splits the bytes from startIndex into strings at each separator byte, stopping after
    ''' cantidad_campos fields when that count is above zero. Characters after the last separator,
    ''' such as a frame's checksum and line feed, are never returned. For a frame whose bytes from
    ''' index 9 are 'a=1;b=2;' followed by checksum and line feed, asking for 3 fields gives 'a=1'
    ''' and 'b=2'.
    ''' </summary>
    Private Function extrae_campos(ByRef data As Byte(), startIndex As UInteger, cantidad_campos As UInteger, Optional separador As Byte = Nothing) As Object()
        Dim rta As New List(Of String)
        Dim i As UInteger
        Dim var As String = ""

        If separador = Nothing Then
            separador = _separadorByte
        End If

        For i = startIndex To data.Count - 1
            If data(i) <> _separadorByte Then
                var &= Chr(data(i))
            Else
                rta.Add(var.Clone)
                var = ""
                If rta.Count >= cantidad_campos And cantidad_campos > 0 Then
                    Exit For
                End If
            End If
        Next

        Return rta.ToArray
    End Function

    ''' <summary>
    ''' Splits at the first '=': 'temp=25' gives 'temp' and '25'. Without '=', or with '=' first, it
    ''' returns the whole text and '?', so callers always get two items.
    ''' </summary>
    Private Function extrae_variable_valor(ByVal data As String) As String()
        Dim rta As New List(Of String)

        Dim Index As Integer = data.IndexOf("=")
        If Index > 0 Then
            rta.Add(Left(data, Index))
            rta.Add(Right(data, Len(data) - Index - 1))
        Else
            rta.Add(data)
            rta.Add("?")
        End If

        Return rta.ToArray
    End Function


    ''' <summary>
    ''' Decodes one complete frame as stored by processNewData: positions 1-2, 3-4 and 5-6 hold the
    ''' hex ids and tick, 7-8 hold the command, and fields start at 9. Returns False for frames
    ''' under 10 bytes or not starting with ':', and True for any other frame, including one with a
    ''' command it does not handle.
    ''' </summary>
    Public Function procesaPaqueteRecibido(ByRef data() As Byte, procesaVariables As procesaVariables_Delegate) As Boolean
        Dim rta As Boolean = False
        Dim idFrom As Byte
        Dim idTo As Byte
        Dim tick As Byte

        If data.Count < 10 Then
            Return False
        Else
            idFrom = Val("&H" & Chr(data(1)) & Chr(data(2)))
            idTo = Val("&H" & Chr(data(3)) & Chr(data(4)))
            tick = Val("&H" & Chr(data(5)) & Chr(data(6)))

            Dim tipo_comando As String = Chr(data(7)) & Chr(data(8))

            Dim params(), params2() As String

            If data(0) = Asc(":") Then    'esto es un paquete
                rta = True

                Select Case tipo_comando
                    Case "rf"   'read firmware
                        ' The three fields become the major, minor and build parts of the stored
                        ' version.
                        params = extrae_campos(data, 9, 3)
                        If params.Count >= 3 Then
                            _version = New Version(params(0), params(1), params(2))
                        End If

                    Case "rv"   'responde lectura de variable
                        params = extrae_campos(data, 9, 3)
                        If params.Count >= 1 Then
                            For Each s As String In params
                                params2 = extrae_variable_valor(s)
                                If params2.Count >= 2 Then
                                    RaiseEvent newVarValue(params2(0), params2(1))
                                End If
                            Next
                        End If
                    Case "wv"

                    ' Expects the memory id, then 'address=data', both in hex. A data string of
                    ' odd length gets a leading '0', so 'ABC' becomes 0x0A, 0xBC.
                    Case "rm"   'responde lectura de memoria
                        params = extrae_campos(data, 9, 3) 'id memoria, startAddres, y len
                        If params.Count >= 2 Then
                            Dim memId As UInt16 = Val("&H" & params(0))
                            params2 = extrae_variable_valor(params(1))
                            If params2.Count >= 2 Then
                                ' Convert.ToUInt64 with base 16 throws FormatException on text
                                ' that is not hex, and that exception leaves this method.
                                Dim startAddress As ULong = Convert.ToUInt64(params2(0), 16)

                                Dim valueBytes As New List(Of Byte)

                                'este montón de líneas sirven para convertir tipos "AABBCC" a bytes
                                If params2(1).Length Mod 2 = 1 Then
                                    params2(1) = "0" & params2(1)
                                End If

                                For i As Integer = 0 To params2(1).Length - 1 Step 2
                                    valueBytes.Add(Val("&H" & params2(1)(i) & params2(1)(i + 1)))
                                Next

                                RaiseEvent newMemValue(memId, startAddress, valueBytes.ToArray)
                            End If
                        End If
                    ' Same layout as the read reply; the decoded bytes are raised as the data
                    ' written.
                    Case "wm"   'responde escritura de memoria
                        params = extrae_campos(data, 9, 3) 'id memoria, startAddres
                        If params.Count >= 2 Then
                            Dim memId As UInt16 = Val("&H" & params(0))
                            params2 = extrae_variable_valor(params(1))
                            If params2.Count >= 2 Then
                                Dim startAddress As ULong = Convert.ToUInt64(params2(0), 16)

                                Dim valueBytes As New List(Of Byte)

                                'este montón de líneas sirven para convertir tipos "AABBCC" a bytes
                                If params2(1).Length Mod 2 = 1 Then
                                    params2(1) = "0" & params2(1)
                                End If

                                For i As Integer = 0 To params2(1).Length - 1 Step 2
                                    valueBytes.Add(Val("&H" & params2(1)(i) & params2(1)(i + 1)))
                                Next

                                RaiseEvent memWritten(memId, startAddress, valueBytes.ToArray)
                            End If
                        End If
                    Case "em"   'responde borrado de memoria
                        ' Erase replies need all four fields, in hex: memory id, address, mode and
                        ' result code.
                        params = extrae_campos(data, 9, 4) 'id memoria, startAddres, y len
                        If params.Count >= 4 Then
                            Dim memId As UInt16 = Val("&H" & params(0))
                            Dim startAddress As ULong = Convert.ToUInt64(params(1), 16)
                            Dim mode As UInt16 = Val("&H" & params(2))
                            Dim result As memory_erase_results = Val("&H" & params(3))

                            RaiseEvent memErase_resp(memId, startAddress, mode, result)
                        End If
                End Select

            Else
                rta = False
            End If
        End If

        Return rta
    End Function

    ''' <summary>
    ''' Wraps a command in place. It inserts sender id, receiver id and tick before the command as
    ''' two upper-case hex digits each, appends the checksum and the end byte, then puts the start
    ''' byte first. For idFrom 1, idTo 5, tick 0 and 'RF', the checksummed bytes '010500RF' sum to
    ''' 0x1BE, so the frame is ':010500RFBE' followed by a line feed.
    ''' </summary>
    Private Sub formatPaquet(ByRef l As List(Of Byte), idTo As Byte)
        Dim s As String = ""
        Dim chksum As String = ""

        s = Right("00" & Hex(_idFrom), 2)
        l.Insert(0, Asc(Left(s, 1)))
        l.Insert(1, Asc(Right(s, 1)))

        s = Right("00" & Hex(idTo), 2)
        l.Insert(2, Asc(Left(s, 1)))
        l.Insert(3, Asc(Right(s, 1)))

        s = Right("00" & Hex(_tx_tick), 2)
        l.Insert(4, Asc(Left(s, 1)))
        l.Insert(5, Asc(Right(s, 1)))
        ' Advances for each built packet, whether or not it is sent, and wraps from 255 back to 0.
        _tx_tick = (_tx_tick + 1) And &HFF

        chksum = Right("00" & Hex(calculaChecksum(l)), 2)
        l.Add(Asc(Left(chksum, 1)))
        l.Add(Asc(Right(chksum, 1)))

        l.Add(_endByte)
        l.Insert(0, _startByte)
    End Sub
#End Region

#Region "public methods"
    ''' <summary>
    ''' Builds but does not send; the caller passes the returned list to a port.
    ''' </summary>
    Public Overridable Function sendReadFirmware(idTo As Byte) As List(Of Byte)
        Dim rta As New List(Of Byte)
        rta.Add(Asc("R"))
        rta.Add(Asc("F"))

        formatPaquet(rta, idTo)
        Return rta
    End Function

    ''' <summary>
    ''' The payload is the variable name followed by one separator, each character taken with Asc.
    ''' </summary>
    Public Overridable Function sendReadVariable(idTo As Byte, ByVal var As String) As List(Of Byte)
        Dim rta As New List(Of Byte)
        rta.Add(Asc("R"))
        rta.Add(Asc("V"))

        For s = 1 To var.Length
            rta.Add(Asc(var(s - 1)))
        Next
        rta.Add(_separadorByte)

        formatPaquet(rta, idTo)
        Return rta
    End Function

    ''' <summary>
    ''' The payload is name=value followed by a separator. No escaping is applied, so a ';' or '='
    ''' inside either part becomes part of the frame syntax.
    ''' </summary>
    Public Overridable Function sendWriteVariable(idTo As Byte, ByVal var As String, ByVal value As String) As List(Of Byte)
        Dim rta As New List(Of Byte)
        rta.Add(Asc("W"))
        rta.Add(Asc("V"))

        For s = 1 To var.Length
            rta.Add(Asc(var(s - 1)))
        Next
        rta.Add(Asc("="))

        For s = 1 To value.Length
            rta.Add(Asc(value(s - 1)))
        Next
        rta.Add(_separadorByte)

        formatPaquet(rta, idTo)

        Return rta
    End Function

    ''' <summary>
    ''' Fields are memory id, address and length in hex without padding, each closed by a separator:
    ''' memId 1, address &amp;H2000 and len 16 give 'RM1;2000;10;'.
    ''' </summary>
    Public Overridable Function sendReadMemory(idTo As Byte, memId As UInt16, startAddress As ULong, len As Byte) As List(Of Byte)
        Dim rta As New List(Of Byte)

        Dim strMemId As String = Hex(memId)
        Dim strAddress As String = Hex(startAddress)
        Dim strLen As String = Hex(len)

        rta.Add(Asc("R"))
        rta.Add(Asc("M"))

        For i As Integer = 1 To strMemId.Length
            rta.Add(Asc(strMemId(i - 1)))
        Next
        rta.Add(_separadorByte)

        For i As Integer = 1 To strAddress.Length
            rta.Add(Asc(strAddress(i - 1)))
        Next
        rta.Add(_separadorByte)

        For i As Integer = 1 To strLen.Length
            rta.Add(Asc(strLen(i - 1)))
        Next
        rta.Add(_separadorByte)

        formatPaquet(rta, idTo)

        Return rta
    End Function

    ''' <summary>
    ''' The payload is the memory id, ';', the address, '=', then two hex digits for each of count
    ''' bytes taken from startIndex, and a final separator.
    ''' </summary>
    Public Overridable Function sendWriteMemory(idTo As Byte, memId As UInt16, startAddress As ULong, bytes() As Byte, startIndex As ULong, count As UInt16) As List(Of Byte)
        Dim rta As New List(Of Byte)

        Dim strMemId As String = Hex(memId)
        Dim strAddress As String = Hex(startAddress)

        rta.Add(Asc("W"))
        rta.Add(Asc("M"))

        For i As Integer = 1 To strMemId.Length
            rta.Add(Asc(strMemId(i - 1)))
        Next
        rta.Add(_separadorByte)

        For i As Integer = 1 To strAddress.Length
            rta.Add(Asc(strAddress(i - 1)))
        Next
        rta.Add(Asc("="))


        For i As Integer = 0 To count - 1
            ' Hex of the masked high nibble has two digits and Asc keeps only the first. For &H3C,
            ' &H30 gives '30' and so '3', while &HC gives 'C', so each byte becomes two
            ' characters.
            rta.Add(Asc(Hex(bytes(startIndex + i) And &HF0)))
            rta.Add(Asc(Hex(bytes(startIndex + i) And &HF)))
        Next
        rta.Add(_separadorByte)

        formatPaquet(rta, idTo)

        Return rta
    End Function

    ''' <summary>
    ''' Same field layout as sendReadMemory, with the erase mode in place of the length.
    ''' </summary>
    Public Overridable Function sendEraseMemory(idTo As Byte, memId As UInt16, startAddress As ULong, mode As Byte) As List(Of Byte)
        Dim rta As New List(Of Byte)

        Dim strMemId As String = Hex(memId)
        Dim strAddress As String = Hex(startAddress)
        Dim strMode As String = Hex(mode)

        rta.Add(Asc("E"))
        rta.Add(Asc("M"))

        For i As Integer = 1 To strMemId.Length
            rta.Add(Asc(strMemId(i - 1)))
        Next
        rta.Add(_separadorByte)

        For i As Integer = 1 To strAddress.Length
            rta.Add(Asc(strAddress(i - 1)))
        Next
        rta.Add(_separadorByte)

        For i As Integer = 1 To strMode.Length
            rta.Add(Asc(strMode(i - 1)))
        Next
        rta.Add(_separadorByte)

        formatPaquet(rta, idTo)

        Return rta
    End Function
#End Region

End Class
