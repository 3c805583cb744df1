''' <summary>
''' Mirrors the weather station's 65536-byte memory over HID in 32-byte blocks and decodes its
''' current weather record. Each block is read twice: once into tempMemory and once into memory. A
''' block is accepted only when both copies match, and otherwise the block is read again. Block 0
''' holds the signature at bytes 0 and 1, the sampling time at byte 16 and the current record
''' position at bytes 30 and 31. After block 0, the block at that position is read and decoded into
''' data, which raises the new-data event. Reads begin on connection and on each tick once the
''' signature is present.
''' </summary>
Public Class WeatherStationWh1081
    Inherits hidDevice

    Private Enum commands As Byte
        _NONE = 0
        Write32 = &HA0
        Read32 = &HA1
        Write1 = &HA2
    End Enum

    ''' <summary>
    ''' The fields are Protected Friend so actualizaCurrentData can fill them, while consumers get
    ''' read-only properties.
    ''' </summary>
    Public Class wh1081_weatherRecord
        Protected Friend _currentPositionTime As Byte = 0
        Protected Friend _indoorHumidity As Byte = 0
        Protected Friend _indoorTemperature As Single = 0
        Protected Friend _outdoorHumidity As Byte = 0
        Protected Friend _outdoorTemperature As Single = 0
        Protected Friend _absolutePressure As Single = 0

        Public ReadOnly Property currentPositionTime As Byte
            Get
                Return Me._currentPositionTime
            End Get
        End Property

        Public ReadOnly Property indoorHumidity As Byte
            Get
                Return Me._indoorHumidity
            End Get
        End Property

        Public ReadOnly Property indoorTemperature As Single
            Get
                Return Me._indoorTemperature
            End Get
        End Property

        Public ReadOnly Property outdoorHumidity As Byte
            Get
                Return Me._outdoorHumidity
            End Get
        End Property

        Public ReadOnly Property outdoorTemperature As Single
            Get
                Return Me._outdoorTemperature
            End Get
        End Property

        Public ReadOnly Property absolutePressure As Single
            Get
                Return Me._absolutePressure
            End Get
        End Property

    End Class

    Public data As New wh1081_weatherRecord

    Private memory(65535) As Byte 'Memoria completa de 65536 bytes
    Private tempMemory(31) As Byte 'Memoria temporal para cargar bloques de 32 bytes
    ''' <summary>
    ''' These fields carry a block read across the packets answering it: readAddress advances 8
    ''' bytes per packet, readAddress_to is the end of a multi-block read (-1 for none), and
    ''' tempMemory_readed selects whether packets land in tempMemory or memory.
    ''' </summary>
    Private command As commands = commands._NONE
    Private readAddress As Integer = -1
    Private readAddress_to As Integer = -1
    Private readCommand_step As Byte = 0
    Private tempMemory_readed As Boolean = False

    Public Sub New(ByRef usbhid As usbhid, ByRef uiThreadParent As System.Windows.Window)
        MyBase.New(usbhid, uiThreadParent, &H1941, &H8021, "WH1081")
        Me.event_newDataAvailable_enabled = True
        ' Zeroing memory makes isEepromInitialized False until block 0 has been read with its
        ' signature.
        Me.clearMemory()
        Me.tickTime = 30 * 1000
    End Sub

    Public Overrides Property estadoConexion() As hidDevice_information.estadosConexion
        Get
            Return MyBase.estadoConexion
        End Get
        Set(ByVal value As hidDevice_information.estadosConexion)
            MyBase.estadoConexion = value
            Select Case value
                Case hidDevice_information.estadosConexion.CONECTADO_PRIMERVOLCADO,
                        hidDevice_information.estadosConexion.CONECTADO_VOLCADOCOMPLETO
                    ' Entering either connected state starts the read of block 0, which then
                    ' chains to the current record.
                    readFixedBlockData()
                Case hidDevice_information.estadosConexion.DESCONECTADO
                    ' Clearing the signature bytes stops the ticks from polling until block 0 is
                    ' read again after reconnection.
                    Me.memory(0) = 0
                    Me.memory(1) = 0
            End Select
        End Set
    End Property

    Public ReadOnly Property isEepromInitialized As Boolean
        Get
            ' The mirror counts as initialized only when byte 0 is &H55 and byte 1 is &HAA.
            If Me.readByteFromMemory(0) = &H55 And Me.readByteFromMemory(1) = &HAA Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Property samplingTime_inMinutes As Byte
        Get
            Return Me.readByteFromMemory(16)
        End Get
        Set(ByVal value As Byte)
            ' A value outside 1 to 240 is ignored without error; a valid value changes only the
            ' local copy in memory.
            If value < 1 Or value > 240 Then Exit Property
            Me.setByteInMemory(16, value)
        End Set
    End Property

    Public ReadOnly Property currentDataPosition As UShort
        Get
            Return Me.readUShortFromMemory(30)
        End Get
    End Property

    Private Function readByteFromMemory(ByVal address As Integer) As Byte
        Return Me.memory(address)
    End Function

    Private Sub setByteInMemory(ByVal address As Integer, ByVal value As Byte)
        Me.memory(address) = value
    End Sub

    Private Function readUShortFromMemory(ByVal address As Integer) As UShort
        ' The value is little-endian: memory(30) = &H20 and memory(31) = &H01 give &H0120 = 288.
        Return (CUShort(Me.readByteFromMemory(address + 1)) << 8) + Me.readByteFromMemory(address)
    End Function

    Private Sub setUShortInMemory(ByVal address As Integer, ByVal value As UShort)
        Me.setByteInMemory(address, value And &HFF)
        Me.setByteInMemory(address + 1, (value >> 8) And &HFF)
    End Sub

    Private Function readShortFromMemory(ByVal address As Integer) As Short
        Dim temp As UShort
        Dim result As Short

        temp = Me.readByteFromMemory(address + 1)
        temp <<= 8
        temp += Me.readByteFromMemory(address)
        ' Bit 15 is the sign and bits 0 to 14 the magnitude, as setShortInMemory writes them: 0x19,
        ' 0x80 reads as -25.
        If temp And &H8000 Then
            temp = temp And &H7FFF
            result = temp
            result *= -1
        Else
            result = temp
        End If
        Return result
    End Function

    Private Sub setShortInMemory(ByVal address As Integer, ByVal value As Short)
        ' Sign-magnitude, mirroring readShortFromMemory: -25 is stored as &H19 followed by &H80.
        If value < 0 Then
            value = Math.Abs(value)
            Me.setByteInMemory(address, value And &HFF)
            Me.setByteInMemory(address + 1, ((value >> 8) And &HFF) Or &H80)
        Else
            Me.setByteInMemory(address, value And &HFF)
            Me.setByteInMemory(address + 1, (value >> 8) And &HFF)
        End If
    End Sub

    Private Sub clearMemory()
        For cnt As Integer = 0 To Me.memory.GetUpperBound(0)
            Me.memory(cnt) = 0
        Next
    End Sub

    Private Function readData_32bytes(ByVal address As UShort, ByVal firstRead As Boolean, Optional ByVal toAddress As Integer = -1) As Boolean
        ' Static keeps the 8-byte frame buffer between calls instead of allocating it each time.
        Static readCommand(7) As Byte

        readCommand(0) = commands.Read32
        readCommand(1) = address >> 8
        readCommand(2) = address And &HFF
        readCommand(3) = &H20

        ' The frame repeats the opcode with a zero address and length &H20; only the first half
        ' carries the block address.
        readCommand(4) = commands.Read32
        readCommand(5) = &H0
        readCommand(6) = &H0
        readCommand(7) = &H20

        ' firstRead True sends the packets to tempMemory, and False sends them to memory for the
        ' comparison pass.
        Me.tempMemory_readed = Not firstRead
        Me.readAddress = address
        Me.readAddress_to = toAddress
        Me.readCommand_step = 0
        Me.command = commands.Read32
        ' State is set before transmitting, so replies are interpreted against this block.
        Return Me.port.transmit(readCommand, 0, 8)
    End Function

    Private Function actualizaCurrentData(ByVal posicion As Integer) As Boolean
        Dim temp As New wh1081_weatherRecord
        Dim rejected As Boolean = False

        temp._currentPositionTime = Me.readByteFromMemory(posicion)
        temp._indoorHumidity = Me.readByteFromMemory(posicion + 1)
        ' Offsets within a record: 0 time, 1 indoor humidity, 2-3 indoor temperature, 4 outdoor
        ' humidity, 5-6 outdoor temperature, 7-8 pressure, all in tenths where divided; bytes
        ' &H1E, &H27 at 7-8 give 10014, so 1001.4.
        temp._indoorTemperature = Me.readShortFromMemory(posicion + 2) / 10
        temp._outdoorHumidity = Me.readByteFromMemory(posicion + 4)
        temp._outdoorTemperature = Me.readShortFromMemory(posicion + 5) / 10
        temp._absolutePressure = Me.readUShortFromMemory(posicion + 7) / 10

        ' Only indoor humidity, indoor temperature and pressure are range-checked; the outdoor
        ' values are taken as read.
        If temp._indoorHumidity < 1 Or temp._indoorHumidity > 99 Then rejected = True
        If temp._indoorTemperature < -40 Or temp._indoorTemperature > 60 Then rejected = True
        If temp._absolutePressure < 920 Or temp._absolutePressure > 1080 Then rejected = True

        If rejected Then
            Return False
        End If

        ' data changes only after every check passed, so consumers never see a half-updated or
        ' rejected record.
        Me.data._currentPositionTime = temp._currentPositionTime
        Me.data._indoorHumidity = temp._indoorHumidity
        Me.data._indoorTemperature = temp._indoorTemperature
        Me.data._outdoorHumidity = temp._outdoorHumidity
        Me.data._outdoorTemperature = temp._outdoorTemperature
        Me.data._absolutePressure = temp._absolutePressure

        Me.raise_newDataAvailableEvent()
        Return True
    End Function

    Protected Overrides Sub tick()
        MyBase.tick()

        ' Polling starts from block 0 so the record position is refreshed before the record itself
        ' is read.
        If Me.isEepromInitialized Then
            readCurrentDataPosition()
        End If

    End Sub

    Public Overrides Sub configurePort()

    End Sub

    Public Overrides Function procesaPaqueteRecibido(ByRef data As Byte()) As Boolean

        Select Case Me.command

            Case commands.Read32
                ' A reply with no read in progress is refused.
                If Me.readAddress < 0 Then
                    Return False
                End If

                ' Each reply carries 8 bytes, so four replies make one 32-byte block.
                Me.readCommand_step += 1

                ' Addresses are 16-bit, so a block read from the last record slot wraps to 0.
                If Me.readCommand_step <= 4 Then
                    For cnt As Integer = 1 To 8
                        If Me.tempMemory_readed Then
                            Me.memory((Me.readAddress + cnt - 1) And &HFFFF) = data(cnt - 1)
                        Else
                            Me.tempMemory(cnt - 1 + (Me.readCommand_step - 1) * 8) = data(cnt - 1)
                        End If

                    Next
                    Me.readAddress += 8
                End If

                ' The block is still incomplete until the fourth reply arrives.
                If Me.readCommand_step < 4 Then Return True

                ' The first pass, into tempMemory, is done, so the same block is read again into
                ' memory.
                If Not Me.tempMemory_readed Then
                    Me.readData_32bytes(Me.readAddress - 32, False, Me.readAddress_to)
                    Return True
                Else
                    ' A single differing byte restarts the block from the tempMemory pass, and
                    ' memory keeps the bytes of the differing read until a later pass overwrites
                    ' them.
                    For cnt As Integer = 0 To 31
                        If Me.memory((Me.readAddress - 32 + cnt) And &HFFFF) <> Me.tempMemory(cnt) Then
                            Me.readData_32bytes(Me.readAddress - 32, True, Me.readAddress_to)
                            Return True
                        End If
                    Next

                    ' Si llegamos hasta este punto, significa que ya tenemos en memoria los datos de este bloque de 32 bytes
                    ' Ahora podemos ver si necesitamos alguna actuación con él: que sea la primera lectura o que sea la página
                    ' de currentData
                    If Me.readAddress <= 32 AndAlso Not Me.isEepromInitialized Then
                        'Es el primer bloque
                        Me.readData_32bytes(0, True, Me.readAddress_to)
                        Return True
                    End If

                    ' After block 0 has been re-read, this matches only when the record position
                    ' is also 0.
                    If (Me.readAddress - 32) = Me.currentDataPosition Then
                        If Me.isEepromInitialized Then
                            ' A record outside the checked ranges restarts the whole cycle from
                            ' block 0.
                            If Not Me.actualizaCurrentData(Me.currentDataPosition) Then
                                Me.readCurrentDataPosition()
                                Return True
                            End If
                        End If
                    End If

                    ' A multi-block read continues with the next block until readAddress reaches
                    ' readAddress_to.
                    If Me.readAddress < Me.readAddress_to Then
                        Me.readData_32bytes(Me.readAddress, True, Me.readAddress_to)
                        Return True
                    Else
                        ' Having just finished block 0 of an initialized mirror, the read moves to
                        ' the record block without an end address.
                        If Me.readAddress <= 32 AndAlso Me.isEepromInitialized Then
                            ' Si ya hemos llegado al momento de leer el current data
                            Me.readData_32bytes(Me.currentDataPosition, True)
                            Return True
                        End If
                        ' Ya hemos terminado
                        ' reseteamos y dejamos que siga
                        Me.readCommand_step = 0
                        Me.readAddress = -1
                        Me.readAddress_to = -1
                        Me.command = commands._NONE
                    End If
                End If

            ' Write replies are accepted but leave the mirror unchanged.
            Case commands.Write1

            Case commands.Write32

            Case Else
                Return False

        End Select

        Return True
    End Function

    Public Function readFixedBlockData() As Boolean
        ' Block 0 is both the fixed configuration block and the holder of the record position.
        Return readData_32bytes(0, True)
    End Function

    Public Function readCurrentDataPosition() As Boolean
        ' The position sits at bytes 30 and 31 of block 0, so reading it means re-reading that
        ' block, which then chains to the record.
        Return Me.readData_32bytes(0, True)
    End Function

    Public Function checkFixedBlockConfig() As Boolean
        ' Returns True whatever the configuration holds.
        Return True
    End Function

End Class
