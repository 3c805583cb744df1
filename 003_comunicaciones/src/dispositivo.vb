' Abstract base for devices that exchange bytes over a port, optionally through a protocol object
' that frames the incoming stream. Raw port bytes arrive in port_readDataAvailable and, when there
' is no protocol or the protocol answers DEVICE_PROCESS, an exact-length copy goes to the
' subclass's procesaPaqueteRecibido. Framed packets raised by the protocol take the path through
' protocolo_newDataAvailable, which marks the device connected and counts them. One shared 100 ms
' timer walks every constructed instance to count down send timeouts and fire periodic tick calls.
' Events are marshalled to the owning window's Dispatcher, and exceptions from those calls are
' swallowed.
Imports System.Windows

Public MustInherit Class dispositivo

    'Agrego un sistema para manejar timeouts
    'Para que no haya que hacer uno por cada herencia de dispositivo
    Public Event Timeout() 'Termine el timeout
    ''' <summary>
    ''' Shared by all instances, with a 100 ms interval; it is enabled as soon as the type
    ''' initializes. Elapsed runs on a thread-pool thread, which is why the list is copied under a
    ''' lock and events go through the Dispatcher.
    ''' </summary>
    Protected Friend Shared WithEvents timerTick As New System.Timers.Timer(100) With {.AutoReset = True, .Enabled = True}
    ''' <summary>
    ''' Every constructed instance is added here under a lock in New, so the timer includes it from
    ''' the next walk.
    ''' </summary>
    Protected Friend Shared dispositivos As New List(Of dispositivo)
    ''' <summary>
    ''' Threads other than the UI's walk this copy, taken under the list's lock, so a device added
    ''' meanwhile waits for the next walk.
    ''' </summary>
    Protected Friend Shared Function dispositivos_copia() As dispositivo()
        SyncLock dispositivos
            Return dispositivos.ToArray()
        End SyncLock
    End Function
    ''' <summary>
    ''' Lookup used by getState_string for the texts "no_conectado" and "conectado".
    ''' </summary>
    Protected Friend Shared strings As New localizer("comunicaciones.dispositivo_strings", System.Reflection.Assembly.GetAssembly(GetType(comunicaciones.dispositivo)))

    Public Enum ESTADOS As Byte
        _NOT_CONNECTED = 0
        _CONNECTED = 1
    End Enum
    ''' <summary>
    ''' Holds a copy of the last bytes passed to transmit. It is kept even when the port is not
    ''' opened, so sendRetryLastBuffer can resend it later.
    ''' </summary>
    Protected Friend lastSentBuffer As New List(Of Byte) ' últimos datos transmitidos

    ''' <summary>
    ''' Every raise path calls CheckAccess on this window's Dispatcher, so it must not be Nothing
    ''' once events can fire.
    ''' </summary>
    Public uiThreadParent As Window = Nothing

    Public Sub New(ByRef _uiParent As Window)
        uiThreadParent = _uiParent
        SyncLock dispositivos
            dispositivos.Add(Me)
        End SyncLock
    End Sub

#Region "data available"
    Public Event newDataAvailable() 'Llegó nueva data - evento generico!

    Private _event_newDataAvailable_enabled As Boolean = False
    ''' <summary>
    ''' Defaults to False, so newDataAvailable stays silent until a caller enables it.
    ''' </summary>
    Public Property event_newDataAvailable_enabled() As Boolean
        Get
            Return _event_newDataAvailable_enabled
        End Get
        Set(ByVal value As Boolean)
            _event_newDataAvailable_enabled = value
        End Set
    End Property
#End Region

#Region "checksum error"
    Public Event checksumError()

    Private _event_checksumError_enabled As Boolean = False
    ''' <summary>
    ''' Only gates the event; the checksum error counter is incremented whatever this is set to.
    ''' </summary>
    Public Property event_checksumError_enabled() As Boolean
        Get
            Return _event_checksumError_enabled
        End Get
        Set(ByVal value As Boolean)
            _event_checksumError_enabled = value
        End Set
    End Property
#End Region

    Public MustOverride ReadOnly Property device_name() As String

#Region "protocolo"
    Protected WithEvents _protocolo As comunicaciones.Protocol
    Public ReadOnly Property protocolo() As comunicaciones.Protocol
        Get
            Return _protocolo
        End Get
    End Property

    Public Event protocoloChanged()

    ''' <summary>
    ''' Because _protocolo is WithEvents, assigning it moves the newDataAvailable and checksumError
    ''' handlers to the new object. protocoloChanged is raised on the caller's thread, without the
    ''' Dispatcher.
    ''' </summary>
    Public Sub setProtocolo(ByVal protocolo As comunicaciones.Protocol)
        _protocolo = protocolo
        RaiseEvent protocoloChanged()
    End Sub

    Public Sub setProtocolo(ByVal id As comunicaciones.Protocol.PROTOCOLOS)
        setProtocolo(comunicaciones.Protocol.getProtocolo(id))
    End Sub

#End Region

#Region "Timeout"

    ''' <summary>
    ''' Remaining milliseconds before a timeout; any value above 0 means armed. Example: transmit
    ''' with 250 leaves 150, then 50, then -50 on the third tick, which is clamped to 0 and fires
    ''' Timeout after about 300 ms.
    ''' </summary>
    Protected Friend _timeoutTime As Long = 0
    Public Property timeoutTime As Long
        Get
            Return _timeoutTime
        End Get
        Set(value As Long)
            _timeoutTime = value
        End Set
    End Property
    ''' <summary>
    ''' Counts expiries since the last clearTimeout, which resets it on every state change and every
    ''' accepted packet.
    ''' </summary>
    Protected Friend _timeoutCnt As Long = 0
    Public Property timeoutCnt As Long
        Get
            Return _timeoutCnt
        End Get
        Set(value As Long)
            _timeoutCnt = value
        End Set
    End Property

    ''' <summary>
    ''' Called from the timer thread. Invoke blocks that thread until the UI handlers return, so a
    ''' slow handler delays the walk of the remaining devices.
    ''' </summary>
    Protected Friend Sub Event_Timeout()
        Static raiseAction As New Action(AddressOf raise_timeout)
        If Not uiThreadParent.Dispatcher.CheckAccess() Then
            Try
                uiThreadParent.Dispatcher.Invoke(raiseAction)
            Catch ex As Exception
            End Try
        Else
            RaiseEvent Timeout()
        End If
    End Sub
    Private Sub raise_timeout()
        RaiseEvent Timeout()
    End Sub
#End Region

#Region "port"

    ''' <summary>
    ''' The setter calls configurePort on every assignment, including Nothing.
    ''' </summary>
    Private WithEvents _port As port = Nothing
    Public Property port() As port
        Get
            Return _port
        End Get
        Set(ByVal value As port)
            _port = value

            Call configurePort() 'Configura el puerto 
        End Set
    End Property
    Public MustOverride Sub configurePort()
#End Region

#Region "Estado de conexion"

    Private __estado As dispositivo.ESTADOS = ESTADOS._NOT_CONNECTED
    Protected Friend Property _estado() As dispositivo.ESTADOS
        Get
            Return Me.__estado
        End Get
        Set(ByVal value As dispositivo.ESTADOS)
            ' stateChanged fires only on a real change. This is why marking _CONNECTED on each
            ' accepted packet does not re-raise it.
            If Me.__estado <> value Then
                Me.__estado = value
                Call stateChanged_event()
            End If
        End Set
    End Property
    Public ReadOnly Property estado() As dispositivo.ESTADOS
        Get
            Return Me._estado
        End Get
    End Property

    Public Sub notConnected()
        Me._estado = ESTADOS._NOT_CONNECTED
    End Sub

#End Region

    Public Event readyToRequestNewData()

    Public Event stateChanged()
    Protected Sub stateChanged_event()
        ' Any state transition disarms a pending timeout and resets its counter before listeners
        ' see the new state.
        Call clearTimeout()

        Static raiseAction As New Action(AddressOf raise_stateChangedEvent)
        If Not uiThreadParent.Dispatcher.CheckAccess() Then
            Try
                uiThreadParent.Dispatcher.Invoke(raiseAction)
            Catch ex As Exception
            End Try
        Else
            RaiseEvent stateChanged()
        End If
    End Sub
    Protected Friend Sub raise_stateChangedEvent()
        RaiseEvent stateChanged()
    End Sub

#Region "Cantidad paquetes recibidos"
    Private _cantidadPaquetesRecibidos As Integer = 0
    Public ReadOnly Property cantidadPaquetesRecibidos As Integer
        Get
            Return Me._cantidadPaquetesRecibidos
        End Get
    End Property

    Private Sub incCantidadPaquetesRecibidos()
        ' The counter wraps: at Int32.MaxValue it is reset to 0 and then incremented to 1.
        If Me._cantidadPaquetesRecibidos = Int32.MaxValue Then Me._cantidadPaquetesRecibidos = 0
        Me._cantidadPaquetesRecibidos += 1
    End Sub

    Private _portOpenedTime As Date = Now()
    Public ReadOnly Property cantidadPaquetesRecibidosPorSegundo As Single
        Get

            ' The extra second keeps the divisor above zero right after opening. Example: 10
            ' packets 4 s after opening gives 10 / 5 = 2.0.
            Return Me._cantidadPaquetesRecibidos / (Now.Subtract(Me._portOpenedTime).TotalSeconds + 1)

        End Get
    End Property
    Public ReadOnly Property cantidadPaquetesRecibidosPorSegundo_string As String
        Get

            ' Same computation as above, formatted with one decimal in the current culture.
            Return String.Format("{0:F1}", Me._cantidadPaquetesRecibidos / (Now.Subtract(Me._portOpenedTime).TotalSeconds + 1))

        End Get
    End Property
    Public ReadOnly Property portOpenedTime As Date
        Get
            Return _portOpenedTime
        End Get
    End Property

    Private _cantidadPaquetesRecibidosChecksumError As Integer = 0
    Public ReadOnly Property cantidadPaquetesRecibidosChecksumError() As Integer
        Get
            Return _cantidadPaquetesRecibidosChecksumError
        End Get

    End Property

    Private Sub incCantidadPaquetesRecibidosChecksumError()
        ' This counter saturates at Int32.MaxValue, unlike the packet counter, which wraps.
        If Me._cantidadPaquetesRecibidosChecksumError < Int32.MaxValue Then Me._cantidadPaquetesRecibidosChecksumError += 1
    End Sub

#End Region

    'poner -1 para desactivar
    Private _tickTime_counter As Long = 0
    ''' <summary>
    ''' Period in ms for tick(); values of 0 or less disable it. The counter must exceed the period,
    ''' so 200 and 250 both fire on the third 100 ms tick (counter 300).
    ''' </summary>
    Private _tickTime As Long = 0
    Public Property tickTime() As Long
        Get
            Return Me._tickTime
        End Get
        Set(ByVal value As Long)
            Me._tickTime = value
            Me._tickTime_counter = 0
        End Set
    End Property

    ''' <summary>
    ''' Called when the port reports _OPENED. It restarts the rate window and zeroes both counters.
    ''' </summary>
    Protected Overridable Sub onPortOpened()
        _portOpenedTime = Now()
        ' Llevar todos los valores a 0 para que no haya conflicto
        Me._cantidadPaquetesRecibidos = 0
        Me._cantidadPaquetesRecibidosChecksumError = 0

    End Sub
    Protected Overridable Sub onPortClosed()
    End Sub

    ''' <summary>
    ''' Runs on the timer thread, not through the Dispatcher.
    ''' </summary>
    Protected Overridable Sub tick()
        'Cuando se cumple el tickTime este evento salta si tickTime es > 0
    End Sub

    'nueva, simple stream-oriented
    Public Sub sendRetryLastBuffer(Optional ByVal timeoutTime As Long = 250)
        ' Nothing selects the path in transmit that reuses lastSentBuffer with its full count.
        Call transmit(Nothing, timeoutTime)
    End Sub
    ''' <summary>
    ''' Returns False when there is no port, nothing to send, or the port is not opened; otherwise
    ''' it returns the port's own result. The timeout is armed only when the port is opened, just
    ''' before sending.
    ''' </summary>
    Public Overridable Function transmit(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer, Optional ByVal timeoutTime As Long = 250) As Boolean 'virtual

        If Me.port Is Nothing Then
            Return False
        End If

        ' Passing Nothing keeps the previous lastSentBuffer, which sendRetryLastBuffer relies on.
        ' Otherwise the count bytes from offset are copied so the caller can reuse its array.
        If buffer IsNot Nothing Then
            Me.lastSentBuffer.Clear()
            For i As Integer = 0 To count - 1
                Me.lastSentBuffer.Add(buffer(offset + i))
            Next i
        Else
            count = Me.lastSentBuffer.Count
        End If

        ' A non-empty buffer with count 0 also ends here, after lastSentBuffer has been emptied.
        If Me.lastSentBuffer.Count = 0 Then Return False

        'Ver el timeout                
        Select Case Me.port.state
            Case comunicaciones.portState.PORT_STATES._OPENED
                Me._timeoutTime = timeoutTime
                Return Me.port.transmit(Me.lastSentBuffer.ToArray(), 0, count)
            Case Else
                'No está conectado, Apago el timeout
                'Dejo la data en el buffer lastSentBuffer por las dudas
                Me._timeoutTime = 0 'Apago timeout...
        End Select

        Return False

    End Function
    Public Function transmit(ByVal buffer() As Byte, Optional ByVal timeoutTime As Long = 250) As Boolean
        If buffer IsNot Nothing Then
            ' For an array, Count() equals its Length, so the whole array is sent.
            Return Me.transmit(buffer, 0, buffer.Count(), timeoutTime)
        Else
            Return Me.transmit(Nothing, 0, 0, timeoutTime)
        End If
    End Function

    ''' <summary>
    ''' A True result is what marks the device connected in protocolo_newDataAvailable. On the raw
    ''' path in port_readDataAvailable the result is ignored.
    ''' </summary>
    Public MustOverride Function procesaPaqueteRecibido(ByRef data() As Byte) As Boolean 'Orden asignados

    ''' <summary>
    ''' Runs on whatever thread the port raises newDataArrived from. Only the first cantidad bytes
    ''' are copied, so the subclass gets an exact-length array; cantidad 0 yields an empty array.
    ''' </summary>
    Private Sub port_readDataAvailable(ByVal bytesRecibidos() As Byte, ByVal cantidad As Integer) Handles _port.newDataArrived 'Llego un paquete del puerto serie

        Static reentrance As Boolean = False
        reentrance = True

        If Me._protocolo IsNot Nothing Then
            ' Any other result leaves the bytes with the protocol, which may later raise its own
            ' newDataAvailable with a framed packet.
            If Me._protocolo.processNewData(bytesRecibidos, cantidad) = comunicaciones.Protocol.processNewData_results.DEVICE_PROCESS Then 'si el protocolo me da el ok le mando los datos
                Dim buffer(0 To cantidad - 1) As Byte 'Creo un buffer y llamo a rutina dinamica
                Array.Copy(bytesRecibidos, buffer, cantidad)
                Call procesaPaqueteRecibido(buffer)
            End If
        Else
            Dim buffer(0 To cantidad - 1) As Byte
            Array.Copy(bytesRecibidos, buffer, cantidad)
            Call procesaPaqueteRecibido(buffer)
        End If
        reentrance = False

    End Sub

    ''' <summary>
    ''' _CLOSED and _WAITING_USB_CONNECTION both disarm the timeout and mark the device
    ''' disconnected, but only _CLOSED calls onPortClosed. portStateChanged is raised for every
    ''' state, including ones not listed.
    ''' </summary>
    Private Sub port_portStateChanged() Handles _port.portStateChanged 'Cambio el estado del puerto
        'Si el puerto se cerró, 
        Select Case Me._port._state
            Case portState.PORT_STATES._CLOSED 'El puerto se cerró
                clearTimeout() 'Apago el timeout
                Me._estado = ESTADOS._NOT_CONNECTED 'Marco como desconectado
                Me.onPortClosed()
            Case portState.PORT_STATES._WAITING_USB_CONNECTION

                clearTimeout() 'Apago el timeout
                Me._estado = ESTADOS._NOT_CONNECTED 'Marco como desconectado

            Case portState.PORT_STATES._OPENED
                Me.onPortOpened()
        End Select

        raise_portStateChangedEvent()
    End Sub

    Protected Sub protocolo_newDataAvailable(ByRef data As Byte()) Handles _protocolo.newDataAvailable
        ' A reply disarms the timeout armed by the transmit that requested it.
        Call clearTimeout() 'Apago el timeout

        If Me.procesaPaqueteRecibido(data) Then 'orden con otra capa... 

            Me._estado = ESTADOS._CONNECTED 'Marco como conectado

            Call incCantidadPaquetesRecibidos()

            ' readyToRequestNewData is raised directly on the current thread and is not gated.
            ' newDataAvailable goes through the flag and the Dispatcher.
            RaiseEvent readyToRequestNewData()
            Call raise_newDataAvailableEvent()

        End If
    End Sub

    ''' <summary>
    ''' The state passed to listeners is read when the event is raised on the UI thread, not when
    ''' the change happened.
    ''' </summary>
    Protected Friend Sub raise_portStateChangedEvent()
        Static raiseAction As New Action(AddressOf raise_portStateChangedEvent_eh)
        If Not uiThreadParent.Dispatcher.CheckAccess() Then
            Try
                uiThreadParent.Dispatcher.Invoke(raiseAction)
            Catch ex As Exception
            End Try
        Else
            RaiseEvent portStateChanged(Me._port.state)
        End If
    End Sub
    Public Event portStateChanged(ByVal portState As portState.PORT_STATES)
    Protected Friend Sub raise_portStateChangedEvent_eh()
        RaiseEvent portStateChanged(Me._port.state)
    End Sub

    Protected Friend Sub raise_newDataAvailableEvent()
        Static raiseAction As New Action(AddressOf raise_newDataAvailableEvent_eh)
        If Me._event_newDataAvailable_enabled = True Then
            If Not uiThreadParent.Dispatcher.CheckAccess() Then
                Try
                    uiThreadParent.Dispatcher.Invoke(raiseAction)
                Catch ex As Exception
                End Try
            Else
                RaiseEvent newDataAvailable()
            End If
        End If
    End Sub
    Protected Friend Sub raise_newDataAvailableEvent_eh()
        RaiseEvent newDataAvailable()
    End Sub

    Protected Sub protocolo_checksumError() Handles _protocolo.checksumError
        Call incCantidadPaquetesRecibidosChecksumError()
        If Me._event_checksumError_enabled = True Then
            ' Created once and reused on every marshalled raise of checksumError.
            Static raiseAction As New Action(AddressOf raise_checksumError)
            If Not uiThreadParent.Dispatcher.CheckAccess() Then
                Try
                    uiThreadParent.Dispatcher.Invoke(raiseAction)
                Catch ex As Exception
                End Try
            Else
                RaiseEvent checksumError()
            End If
        End If
    End Sub
    Private Sub raise_checksumError()
        RaiseEvent checksumError()
    End Sub

    ''' <summary>
    ''' Going through the public properties sets the same fields the timer reads.
    ''' </summary>
    Private Sub clearTimeout()
        Me.timeoutTime = 0
        Me.timeoutCnt = 0
    End Sub

    ''' <summary>
    ''' Interval is a Double; subtracting it from a Long field rounds the result back to a whole
    ''' number. Event_Timeout and tick() are called synchronously inside this loop.
    ''' </summary>
    Private Shared Sub timerTick_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles timerTick.Elapsed

        For Each d In dispositivos_copia()
            If d._timeoutTime > 0 Then
                d._timeoutTime -= timerTick.Interval
                If d._timeoutTime <= 0 Then
                    d._timeoutTime = 0
                    d._timeoutCnt += 1
                    d.Event_Timeout()
                End If
            End If

            If d._tickTime > 0 Then 'Si tengo tick time activado, dispara el evento
                d._tickTime_counter += timerTick.Interval
                If d._tickTime_counter > d._tickTime Then
                    d._tickTime_counter = 0
                    d.tick()
                End If
            End If

        Next d

    End Sub

    Public Function getState_string()
        Dim state As String = ""

        ' Any value outside the two known states yields "?". The shared overload below gives the
        ' same result for a device passed in.
        Select Case Me.estado
            Case ESTADOS._NOT_CONNECTED
                state = strings.GetString("no_conectado")
            Case ESTADOS._CONNECTED
                state = strings.GetString("conectado")
            Case Else
                state = "?"
        End Select

        Return state

    End Function

    Public Shared Function getState_string(ByRef dispositivo As comunicaciones.dispositivo)
        Dim state As String = ""

        Select Case dispositivo.estado
            Case ESTADOS._NOT_CONNECTED
                state = strings.GetString("no_conectado")
            Case ESTADOS._CONNECTED
                state = strings.GetString("conectado")
            Case Else
                state = "?"
        End Select

        Return state

    End Function


    Public Function getLoadCellKg(rawValue_Porcentaje As Single, zero As Single, span As Single, loadCellCapacity As UInt16) As Single
        ' Operators are evaluated left to right. Example: raw 60, zero 10, capacity 500, span 1
        ' gives 50 * 500 = 25000, then / 100 = 250, then * 1 = 250.
        Return (rawValue_Porcentaje - zero) * loadCellCapacity / 100 * span
    End Function

End Class
