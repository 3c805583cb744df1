' Wraps a System.IO.Ports.SerialPort as a port, opening and closing it by assigning a state
' property. The settings properties keep their own copies and push them through configPort, which
' closes an open port, applies the values and reopens it by assigning _OPEN. The DataReceived
' handler reads incoming bytes into the inherited buffer and announces them with
' raise_newDataArrived. The shared functions list the machine's ports in COM-number order.
Imports System.IO.Ports

Public Class serialPort
    Inherits port


    Protected Friend Shared serialPort_strings As New localizer("Comunicaciones.serialPort_strings", GetType(serialPort).Assembly)


    Public Sub New(portName As String)
        ' PortName is set before init so configPort acts on the named port. basePort already
        ' exists here because field initializers run before the constructor body.
        basePort.PortName = portName
        init()
    End Sub
    Private Class serialPort_sorter
        Implements IComparer(Of String)
        Public Shared instance As New serialPort_sorter
        ''' <summary>
        ''' usar siempre la instancia shared instance
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()

        End Sub
        Public Function Compare(x As String, y As String) As Integer Implements IComparer(Of String).Compare

            ' When both names start with COM, ignoring case, the prefix is dropped and the shorter
            ' number is padded with zeros. So COM9 against COM10 compares "09" with "10", and COM9
            ' sorts first. Any other pair compares as plain strings.
            If x.ToUpper.StartsWith("COM") And y.ToUpper.StartsWith("COM") Then
                x = x.Remove(0, 3)
                y = y.Remove(0, 3)
                If x.Length > y.Length Then
                    y = New String("0"c, x.Length - y.Length) & y
                ElseIf x.Length < y.Length Then
                    x = New String("0"c, y.Length - x.Length) & x
                End If
                Return String.Compare(x, y)
            Else
                Return String.Compare(x, y)
            End If
        End Function

    End Class



    Public WithEvents basePort As System.IO.Ports.SerialPort = New System.IO.Ports.SerialPort


    Public Event readDataLost()

    Private Sub init()
        configPort()
        ' ReDim sets the upper bound to ReadBufferSize, so the array holds one byte more than the
        ' driver's read buffer.
        ReDim bytesRecibidos(basePort.ReadBufferSize)
    End Sub



    Public Enum SERIALPORT_BAUDRATES As Integer
        _9600 = 9600
        _115200 = 115200
    End Enum
    Private _baudrate As SERIALPORT_BAUDRATES = SERIALPORT_BAUDRATES._115200
    Public Property baudrate As SERIALPORT_BAUDRATES
        Get
            Return Me._baudrate
        End Get
        Set(value As SERIALPORT_BAUDRATES)
            If Me._baudrate <> value Then
                Me._baudrate = value
            End If

            ' The check is against the live port, not the old stored value, so assigning the same
            ' value still reconfigures if basePort differs.
            If _baudrate <> basePort.BaudRate Then
                Me.configPort()
            End If
        End Set
    End Property

    Private _discardNull As Boolean = False
    Public Property discardNull As Boolean
        Get
            Return Me._discardNull
        End Get
        Set(value As Boolean)
            If Me._discardNull <> value Then
                Me._discardNull = value
            End If

            If _discardNull <> basePort.DiscardNull Then
                Me.configPort()
            End If
        End Set
    End Property


    Private _receivedBytesThreshold As Int32 = 10
    Public Property receivedBytesThreshold As Integer
        Get
            Return Me._receivedBytesThreshold
        End Get
        Set(value As Integer)
            If Me._receivedBytesThreshold <> value Then
                Me._receivedBytesThreshold = value
            End If

            If Me._receivedBytesThreshold <> basePort.ReceivedBytesThreshold Then
                Me.configPort()
            End If
        End Set
    End Property

    Protected Friend Overrides Property _state() As portState.PORT_STATES
        Get
            ' On the first read, an unknown state is taken from basePort.IsOpen and the change is
            ' announced.
            If Me.__state = portState.PORT_STATES._UNKNOWN Then
                If Me.basePort.IsOpen Then
                    Me.__state = portState.PORT_STATES._OPENED
                Else
                    Me.__state = portState.PORT_STATES._CLOSED
                End If
                Me.raise_portStateChanged()
            End If
            Return Me.__state
        End Get
        Set(value As portState.PORT_STATES)
            If Me.__state = value Then
            Else
                Me.__state = value
                Select Case Me.__state
                    ' Assigning _CLOSE or _OPEN is a request: the state passes through _CLOSING or
                    ' _OPENING and ends as the outcome. After the setter returns it is never
                    ' _CLOSE or _OPEN. Any other value is only stored.
                    Case portState.PORT_STATES._CLOSE

                        Me.__state = portState.PORT_STATES._CLOSING

                        If Not basePort.IsOpen Then
                            Me.__state = portState.PORT_STATES._CLOSED
                        Else
                            Try

                                basePort.Close()
                                Me.__state = portState.PORT_STATES._CLOSED
                            Catch ex As Exception
                                Me.__state = portState.PORT_STATES._CLOSING_ERROR
                            End Try
                        End If


                    Case portState.PORT_STATES._OPEN


                        Me.__state = portState.PORT_STATES._OPENING

                        If basePort.IsOpen Then
                            Me.__state = portState.PORT_STATES._OPENED
                        Else
                            Try

                                basePort.WriteTimeout = 1000
                                ' The port is closed at this point, so configPort only applies the
                                ' settings and does not re-enter this setter.
                                Me.configPort()
                                basePort.Open()

                                Me.__state = portState.PORT_STATES._OPENED

                            Catch ex As Exception
                                Me.__state = portState.PORT_STATES._OPENING_ERROR

                            End Try
                        End If

                End Select

                Me.raise_portStateChanged()
            End If
        End Set
    End Property

    Private Sub configPort()
        With basePort
            Dim puertoAbierto As Boolean = .IsOpen
            If .IsOpen Then .Close()


            .BaudRate = Me._baudrate
            .DiscardNull = Me._discardNull
            .ReceivedBytesThreshold = Me._receivedBytesThreshold

            'establecer todas las propiedades necesarias
            If puertoAbierto Then
                ' Reopening goes through the state setter. From _OPENED this passes through
                ' _OPENING back to _OPENED, or ends in _OPENING_ERROR if Open throws.
                Me._state = portState.PORT_STATES._OPEN

            End If
        End With
    End Sub


    Public Overrides Function transmit(buffer() As Byte, offset As Integer, count As Integer) As Boolean
        'si el puerto está cerrado no permitir enviar datos
        Select Case Me.__state
            ' Writes happen only in _OPENED. A failed write assigns _CLOSED, which the setter
            ' stores and announces without calling Close.
            Case portState.PORT_STATES._OPENED
                Try
                    basePort.Write(buffer, offset, count)
                Catch ex As Exception
                    Me._state = portState.PORT_STATES._CLOSED
                    Return False
                End Try
            Case Else
                Return False
        End Select
        Return True
    End Function
    Public Overrides Function ToString() As String
        Return basePort.PortName
    End Function

#Region "manejo de los eventos del puerto"

    Private Sub basePort_DataReceived(sender As Object, e As SerialDataReceivedEventArgs) Handles basePort.DataReceived
        If basePort.IsOpen Then
            ' BytesToRead is the requested count, and Read returns how many bytes it copied;
            ' listeners get that second count. SerialPort raises this event on a secondary thread.
            Me.cantidadBytesRecibidos = Me.basePort.BytesToRead
            Try
                Me.cantidadBytesRecibidos = Me.basePort.Read(Me.bytesRecibidos, 0, cantidadBytesRecibidos)
                Me.raise_newDataArrived()

            Catch ex As Exception
                'se corrió el puerto virtual a otra aplicación

                Me.cantidadBytesRecibidos = 0
                ' If the read fails, the count is zeroed and pending input is discarded, so
                ' nothing is announced.
                Me.basePort.DiscardInBuffer()

            End Try
        End If
    End Sub
    Private Sub basePort_ErrorReceived(sender As Object, e As SerialErrorReceivedEventArgs) Handles basePort.ErrorReceived

    End Sub

    Private Sub basePort_Disposed(sender As Object, e As EventArgs) Handles basePort.Disposed
        ' _DISPOSED matches no case in the setter, so it is only stored and announced.
        _state = portState.PORT_STATES._DISPOSED
    End Sub


#End Region


#Region "Funciones Shared"
    Public Shared Function getSerialPorts() As serialPort()
        Dim result As New List(Of serialPort)
        For Each portName In getSerialPorts_names()
            result.Add(New serialPort(portName))
        Next
        Return result.ToArray
    End Function
    Public Shared Function getSerialPorts_names() As String()
        Dim result As New List(Of String)
        result.AddRange(serialPortEnumerator.GetSerialPorts())
        ' Each call builds new serialPort objects, one per name, in the sorter's COM-number order.
        result.Sort(serialPort_sorter.instance)

        Return result.ToArray
    End Function

#End Region
End Class
