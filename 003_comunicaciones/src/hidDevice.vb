''' <summary>
''' Represents a USB HID device. Each instance is built with vendor and product ids, which go into a
''' hidDevice_information, and gets a hidPort bound to itself. Incoming reports arrive through
''' newBufferIn, wait in BufferIn, and are passed straight to the hidPort before Read is raised.
''' Plug and unplug notifications set the port state first, then raise Plugged or Unplugged. The
''' shared getHidDevice methods search usbhid.hidDevices for created devices, and
''' getHidDevice_information searches usbhid.detected_devices.
''' </summary>
Public MustInherit Class hidDevice
    Inherits dispositivo
    ''' <summary>
    ''' This field is shared, so every constructor call overwrites it and all instances see the
    ''' usbhid passed to the most recent one.
    ''' </summary>
    Protected Friend Shared _usbhid As usbhid = Nothing

    Public Sub New(ByRef usbhid As usbhid, ByRef uiThreadParent As System.Windows.Window, vendorId As Integer, productId As Integer, device_name As String)
        MyBase.New(uiThreadParent)
        _usbhid = usbhid
        _device_name = device_name
        ' These ids are what getHidDevice(vendorId, productId) later matches against.
        information = New hidDevice_information With {._vendorId = vendorId, ._productId = productId}
        port = New hidPort(Me)
    End Sub
    Enum codigoEventos As Byte
        evento_plugged
        evento_unplugged
        evento_read
    End Enum
    Public Event Plugged()
    Public Event Unplugged()
    Public Event Read()
    Public BufferIn As New List(Of Array)
    Protected Friend Sub _raiseevent(evento As codigoEventos)
        Select Case evento
            Case codigoEventos.evento_plugged
                ' Assigning _state raises portStateChanged only when the value actually changes.
                port._state = portState.PORT_STATES._OPENED
                RaiseEvent Plugged()
            Case codigoEventos.evento_read
                ' The oldest queued buffer is processed, and its full length is used as the byte
                ' count.
                CType(port, hidPort).hidPort_DataReceived(BufferIn(0), BufferIn(0).Length)
                ' The entry is removed only after the port has handled it, so an exception in
                ' hidPort_DataReceived leaves it at the head of the queue.
                BufferIn.RemoveAt(0)
                RaiseEvent Read()
            Case codigoEventos.evento_unplugged
                port._state = portState.PORT_STATES._WAITING_USB_CONNECTION
                RaiseEvent Unplugged()
        End Select
    End Sub

    Protected Friend Sub newBufferIn(b() As Byte)
        BufferIn.Add(b)
        ' Each buffer is processed as soon as it is queued, so the queue is drained one entry per
        ' call.
        _raiseevent(codigoEventos.evento_read)
    End Sub

    Private _device_name As String = "hidDevice_no_name"
    Public Overrides ReadOnly Property device_name As String
        Get
            Return _device_name
        End Get
    End Property
    Public Property information As hidDevice_information = Nothing
    Public Overridable Property estadoConexion As hidDevice_information.estadosConexion
        Get
            ' With no information there is no port check, and the device counts as disconnected.
            If information Is Nothing Then Return hidDevice_information.estadosConexion.DESCONECTADO
            ' The stored state is refreshed against the port before it is returned, so the getter
            ' can change it.
            information.checkPortState(port)
            Return information._estadoConexion
        End Get
        Set(value As hidDevice_information.estadosConexion)
            If information Is Nothing Then Return
            information._estadoConexion = value
            ' Checking after the assignment lets the port state override the value just set.
            information.checkPortState(port)
        End Set
    End Property


    '#######################################################
    '############## Shared Read Methods
    Public Overloads Shared Function getHidDevice(lParam As Integer) As hidDevice
        ' This only finds devices already created in usbhid.hidDevices, and the first match is
        ' returned.
        Dim lista() As dispositivo = (From x In usbhid.hidDevices() Where x.information._lParam = lParam).ToArray
        If lista Is Nothing Then Return Nothing
        If lista.Count < 1 Then Return Nothing
        Return lista(0)
    End Function
    ''' <summary>
    ''' Devuelve la primera referencia al dispositivo que coincida con vendorId y productId
    ''' </summary>
    ''' <param name="vendorId"></param>
    ''' <param name="productId"></param>
    ''' <returns></returns>
    Public Overloads Shared Function getHidDevice(vendorId As Integer, productId As Integer) As hidDevice
        Dim lista() As dispositivo = (From x In usbhid.hidDevices() Where x.information._vendorId = vendorId And x.information._productId = productId).ToArray
        If lista Is Nothing Then Return Nothing
        If lista.Count < 1 Then Return Nothing
        Return lista(0)
    End Function
    ''' <summary>
    ''' Busca según en lParam, la información de un dispositivo detectado en el puerto USB.
    ''' Puede ser usado para conocer la existencia de un dispositivo que esta conectado en un puerto USB, 
    ''' o por ejemplo la cantidad de USB compatibles conectados.
    ''' </summary>
    ''' <param name="lParam"></param>
    ''' <returns></returns>
    Public Shared Function getHidDevice_information(lParam As Integer) As hidDevice_information
        ' This uses detected_devices, so it works for devices seen on USB even when no hidDevice
        ' object exists for them.
        Dim lista() As hidDevice_information = (From x In usbhid.detected_devices Where x.lParam = lParam).ToArray
        If lista Is Nothing Then Return Nothing
        If lista.Count < 1 Then Return Nothing
        Return lista(0)
    End Function


    Public Overrides Sub configurePort()

    End Sub

    Public Overrides Function procesaPaqueteRecibido(ByRef data() As Byte) As Boolean

    End Function
End Class
