' Wraps a USB HID device so callers can issue binary-protocol commands and receive its replies as
' events. generic_device creates a protocolo_usb_bin object and stores it in _protocolo. Each
' command method checks which protocol _protocolo reports, casts it, and returns the byte array
' that object builds, or Nothing for any other protocol. Replies travel the other way: handlers on
' the WithEvents field re-raise each protocol event, first caching the version and the
' command/data mode. usbSerie binds the base device to one fixed vendor/product id pair, and
' hidDevice_information keeps descriptor data and maps connection states to port states.
Imports System.Windows
Imports comunicaciones.protocolo_usb_bin

''' <summary>
''' Device with a configurable vendor id, product id and name, driven only through the binary USB
''' protocol object it owns.
''' </summary>
Public Class generic_device
    Inherits hidDevice

    Public Sub New(ByRef usbhid As usbhid,
                   ByRef [uiThreadForm] As System.Windows.Window,
                   ByVal vid As Integer,
                   ByVal pid As Integer,
                   ByVal device_name As String)
        ' VB runs field initializers after MyBase.New and before the rest of this body, so
        ' _usb_bin_protocol already holds a new instance when the next line copies it into
        ' _protocolo.
        MyBase.New(usbhid, [uiThreadForm], vid, pid, device_name)
        ' Every command method below dispatches on _protocolo, so leaving this assignment out
        ' would make each of them return Nothing.
        _protocolo = _usb_bin_protocol
    End Sub

    ''' <summary>
    ''' These events mirror the protocol object's events one to one, so subscribers see the replies
    ''' without holding a reference to the protocol object.
    ''' </summary>
    Public Event version_updated()
    Public Event erase_result(ByVal object_id As Byte, ByVal result As PROTOCOLO_USB_BINARIO_ERROR_CODES)
    Public Event downloading(ByVal object_id As Byte, ByVal progress As Single, ByVal send_command As Byte())
    Public Event download_finished(ByVal object_id As Byte, ByVal progress As Single, ByVal result As PROTOCOLO_USB_BINARIO_ERROR_CODES)
    Public Event cmd_data_mode_updated(ByVal cmd_data_mode As PROTOCOLO_USB_BINARIO_CMD_DATA_MODES)
    Public Event data_response(ByRef rxBuffer As Byte())
    Public Event mem_read_response(ByVal result As PROTOCOLO_USB_BINARIO_ERROR_CODES, ByVal progress As Single, ByVal newData As Byte(), ByVal address As UInt32, ByVal send_command As Byte())
    Public Event mem_ready_we_response(ByVal result As PROTOCOLO_USB_BINARIO_ERROR_CODES)
    Public Event mem_erase_response(ByVal result As PROTOCOLO_USB_BINARIO_ERROR_CODES)
    Public Event get_var_response(ByVal result As PROTOCOLO_USB_BINARIO_ERROR_CODES, ByVal var_id As Byte, ByVal data As Byte())
    Public Event error_response(ByVal comand As PROTOCOLO_USB_BINARIO_CMDS, ByVal subcomand As Object, ByVal result As PROTOCOLO_USB_BINARIO_ERROR_CODES)

    ''' <summary>
    ''' WithEvents is what binds the Handles clauses at the end of the class; replacing this
    ''' instance would move those handlers to the new object.
    ''' </summary>
    Private WithEvents _usb_bin_protocol As protocolo_usb_bin = New protocolo_usb_bin

    Public Overrides Sub configurePort()
    End Sub

    Public Overrides Function procesaPaqueteRecibido(ByRef data() As Byte) As Boolean

    End Function

    ''' <summary>
    ''' All eleven command methods share this shape: a Select on the protocol kind, a DirectCast to
    ''' protocolo_usb_bin, and a call to its method of the same name with the result returned
    ''' unchanged.
    ''' </summary>
    Public Function query_system_firmwareversion(Optional ByVal params As Byte() = Nothing) As Byte()
        Select Case _protocolo.protocolo

            Case Protocol.PROTOCOLOS._usb_binario
                Return DirectCast(_protocolo, comunicaciones.protocolo_usb_bin).query_system_firmwareversion

            ' With any other protocol kind no command is built, so callers must handle a Nothing
            ' result.
            Case Else
                Return Nothing
        End Select
    End Function

    Public Function execute_system_reset(Optional ByVal params As Byte() = Nothing) As Byte()
        Select Case _protocolo.protocolo

            Case Protocol.PROTOCOLOS._usb_binario
                Return DirectCast(_protocolo, comunicaciones.protocolo_usb_bin).execute_system_reset

            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' mem_id, address and count go to the protocol object unchanged, and no range check is made
    ''' here.
    ''' </summary>
    Public Function query_memory_read(ByVal mem_id As Byte, ByVal address As UInt32, ByVal count As UInt32) As Byte()
        Select Case _protocolo.protocolo

            Case Protocol.PROTOCOLOS._usb_binario
                Return DirectCast(_protocolo, comunicaciones.protocolo_usb_bin).query_memory_read(mem_id, address, count)

            Case Else
                Return Nothing
        End Select
    End Function

    Public Function exec_memory_read() As Byte()
        Select Case _protocolo.protocolo

            Case Protocol.PROTOCOLOS._usb_binario
                Return DirectCast(_protocolo, comunicaciones.protocolo_usb_bin).exec_memory_read

            Case Else
                Return Nothing
        End Select
    End Function

    Public Function query_memory_ready_we(ByVal mem_id As Byte) As Byte()
        Select Case _protocolo.protocolo

            Case Protocol.PROTOCOLOS._usb_binario
                Return DirectCast(_protocolo, comunicaciones.protocolo_usb_bin).query_memory_ready_we(mem_id)

            Case Else
                Return Nothing
        End Select
    End Function

    Public Function set_memory_erase(ByVal mem_id As Byte) As Byte()
        Select Case _protocolo.protocolo

            Case Protocol.PROTOCOLOS._usb_binario
                Return DirectCast(_protocolo, comunicaciones.protocolo_usb_bin).set_memory_erase(mem_id)

            Case Else
                Return Nothing
        End Select
    End Function

    Public Function get_var(ByVal id As Byte) As Byte()
        Select Case _protocolo.protocolo

            Case Protocol.PROTOCOLOS._usb_binario
                Return DirectCast(_protocolo, comunicaciones.protocolo_usb_bin).get_var(id)

            Case Else
                Return Nothing
        End Select
    End Function
    Public Function set_var(ByVal id As Byte, ByVal data() As Byte) As Byte()
        Select Case _protocolo.protocolo

            Case Protocol.PROTOCOLOS._usb_binario
                Return DirectCast(_protocolo, comunicaciones.protocolo_usb_bin).set_var(id, data)

            Case Else
                Return Nothing
        End Select
    End Function

    Public Function set_cmd_data_mode_command(Optional ByVal params As Byte() = Nothing) As Byte()
        Select Case _protocolo.protocolo

            Case Protocol.PROTOCOLOS._usb_binario
                Return DirectCast(_protocolo, comunicaciones.protocolo_usb_bin).set_cmd_data_mode_command

            Case Else
                Return Nothing
        End Select
    End Function

    Public Function set_cmd_data_mode_data(Optional ByVal params As Byte() = Nothing) As Byte()
        Select Case _protocolo.protocolo

            Case Protocol.PROTOCOLOS._usb_binario
                Return DirectCast(_protocolo, comunicaciones.protocolo_usb_bin).set_cmd_data_mode_data

            Case Else
                Return Nothing
        End Select
    End Function

    Public Function set_boot_erase_app(Optional ByVal params As Byte() = Nothing) As Byte()
        Select Case _protocolo.protocolo

            Case Protocol.PROTOCOLOS._usb_binario
                Return DirectCast(_protocolo, comunicaciones.protocolo_usb_bin).set_boot_erase_app

            Case Else
                Return Nothing
        End Select
    End Function

    Public Function set_boot_download_app(Optional ByVal params As Byte() = Nothing) As Byte()
        Select Case _protocolo.protocolo

            Case Protocol.PROTOCOLOS._usb_binario
                ' The payload is object_data as stored by the setter, so object_data has to be
                ' assigned before this call; the True flag is passed as it stands.
                Return DirectCast(_protocolo, comunicaciones.protocolo_usb_bin).set_boot_download_app(object_data, True)

            Case Else
                Return Nothing
        End Select
    End Function

    Public ReadOnly Property version() As PROTOCOLO_USB_BINARIO_VERSION
        Get
            Return _version
        End Get
    End Property
    ''' <summary>
    ''' Written only by the version_updated handler, so it keeps its default value until the device
    ''' first reports a version.
    ''' </summary>
    Private _version As PROTOCOLO_USB_BINARIO_VERSION

    Public ReadOnly Property cmd_data_mode() As PROTOCOLO_USB_BINARIO_CMD_DATA_MODES
        Get
            Return _cmd_data_mode
        End Get
    End Property
    ''' <summary>
    ''' Written only by the cmd_data_mode_updated handler, which raises the matching event straight
    ''' after it.
    ''' </summary>
    Private _cmd_data_mode As PROTOCOLO_USB_BINARIO_CMD_DATA_MODES

    Public Property object_data As Byte()
        Get
            Return _object_data
        End Get
        Set(value As Byte())
            'Protege la escritura del campo object_data impidiendo al cliente modificar el contenido
            _object_data = New Byte(0 To value.Length - 1) {}
            Array.Copy(value, _object_data, _object_data.Length)
        End Set
    End Property
    Private _object_data As Byte()

    ''' <summary>
    ''' Returns 0 while object_data has never been assigned; otherwise it returns the element count
    ''' converted to UInt32, so a 512-byte image gives 512.
    ''' </summary>
    Public ReadOnly Property object_data_len As UInt32
        Get
            If _object_data Is Nothing Then
                Return 0
            Else
                Return CType(_object_data.Count, UInt32)
            End If
        End Get
    End Property

    ''' <summary>
    ''' The cached copy is refreshed before the event is raised, so a subscriber that reads the
    ''' version property inside its handler sees the new value.
    ''' </summary>
    Private Sub _usb_bin_protocol_version_updated() Handles _usb_bin_protocol.version_updated
        _version = _usb_bin_protocol.version
        RaiseEvent version_updated()
    End Sub
    Private Sub _usb_bin_protocol_erase_result(ByVal object_id As Byte, ByVal result As PROTOCOLO_USB_BINARIO_ERROR_CODES) Handles _usb_bin_protocol.erase_result
        RaiseEvent erase_result(object_id, result)
    End Sub
    Private Sub _usb_bin_protocol_downloading(ByVal object_id As Byte, ByVal progress As Single, ByVal send_command As Byte()) Handles _usb_bin_protocol.downloading
        RaiseEvent downloading(object_id, progress, send_command)
    End Sub
    Private Sub _usb_bin_protocol_download_finished(ByVal object_id As Byte, ByVal progress As Single, ByVal result As PROTOCOLO_USB_BINARIO_ERROR_CODES) Handles _usb_bin_protocol.download_finished
        RaiseEvent download_finished(object_id, progress, result)
    End Sub
    ''' <summary>
    ''' The mode is read back from the protocol object rather than taken from event arguments and is
    ''' passed along with the re-raised event.
    ''' </summary>
    Private Sub _usb_bin_protocol_cmd_data_mode_updated() Handles _usb_bin_protocol.cmd_data_mode_updated
        _cmd_data_mode = _usb_bin_protocol.cmd_data_mode
        RaiseEvent cmd_data_mode_updated(_cmd_data_mode)
    End Sub
    ''' <summary>
    ''' The buffer is forwarded ByRef, so a subscriber that reassigns rxBuffer replaces the array
    ''' the protocol object holds.
    ''' </summary>
    Private Sub _usb_bin_protocol_data_response(ByRef rxBuffer As Byte()) Handles _usb_bin_protocol.data_response
        RaiseEvent data_response(rxBuffer)
    End Sub
    ''' <summary>
    ''' The handler name differs, but it is bound to error_response and forwards the command, the
    ''' subcommand object and the error code unchanged.
    ''' </summary>
    Private Sub _usb_bin_protocol_response_error(ByVal comand As PROTOCOLO_USB_BINARIO_CMDS, ByVal subcomand As Object, ByVal result As PROTOCOLO_USB_BINARIO_ERROR_CODES) Handles _usb_bin_protocol.error_response
        RaiseEvent error_response(comand, subcomand, result)
    End Sub
    Private Sub _usb_bin_protocol_mem_read_response(ByVal result As PROTOCOLO_USB_BINARIO_ERROR_CODES, ByVal progress As Single, ByVal newData As Byte(), ByVal address As UInt32, ByVal send_command As Byte()) Handles _usb_bin_protocol.mem_read_response
        RaiseEvent mem_read_response(result, progress, newData, address, send_command)
    End Sub
    Private Sub _usb_bin_protocol_mem_ready_we_response(ByVal result As PROTOCOLO_USB_BINARIO_ERROR_CODES) Handles _usb_bin_protocol.mem_ready_we_response
        RaiseEvent mem_ready_we_response(result)
    End Sub
    Private Sub _usb_bin_protocol_mem_erase_response(ByVal result As PROTOCOLO_USB_BINARIO_ERROR_CODES) Handles _usb_bin_protocol.mem_erase_response
        RaiseEvent mem_erase_response(result)
    End Sub
    Private Sub _usb_bin_protocol_get_var_response(ByVal result As PROTOCOLO_USB_BINARIO_ERROR_CODES, ByVal var_id As Byte, ByVal data As Byte()) Handles _usb_bin_protocol.get_var_response
        RaiseEvent get_var_response(result, var_id, data)
    End Sub
End Class

''' <summary>
''' Same base device, but the vendor id &amp;H4D8, product id &amp;H1 and the name "USB-Serie" are
''' fixed in the constructor, so instances differ only in the usbhid object and window they are
''' given.
''' </summary>
Public Class usbSerie
    Inherits hidDevice

    Public Sub New(ByRef usbhid As usbhid, ByRef uiThreadForm As System.Windows.Window)
        MyBase.New(usbhid, uiThreadForm, &H4D8, &H1, "USB-Serie")
    End Sub

    Public Overrides Sub configurePort()

    End Sub

    Public Overrides Function procesaPaqueteRecibido(ByRef data() As Byte) As Boolean

    End Function
End Class

''' <summary>
''' Holds descriptor strings, ids and a connection state, with Protected Friend fields written from
''' elsewhere in the assembly and read-only public properties.
''' </summary>
Public Class hidDevice_information
    ''' <summary>
    ''' The numeric values do not follow connection order: CONECTADO is 0 and DESCONECTADO is 2, so
    ''' code that compares states numerically would misorder them.
    ''' </summary>
    Public Enum estadosConexion
        CONECTADO = 0
        CONECTANDO = 1
        DESCONECTADO = 2
        CONECTADO_PRIMERVOLCADO = 3
        CONECTADO_VOLCADOCOMPLETO = 4
    End Enum

    ''' <summary>
    ''' Strings start empty and the ids and lParam start at -1, a value that cannot be a vendor or
    ''' product id read from a device; the state starts as DESCONECTADO.
    ''' </summary>
    Public Sub New()
        _vendorName = ""
        _serialNumber = ""
        _productName = ""
        _vendorId = -1
        _productId = -1
        _lParam = -1
        _estadoConexion = estadosConexion.DESCONECTADO
    End Sub

    ''' <summary>
    ''' Joins the two fields with a hyphen, so product "ABC" and serial "123" give "ABC-123", and a
    ''' freshly constructed object gives just "-".
    ''' </summary>
    Public ReadOnly Property productName_serialNumber As String
        Get
            Return String.Format("{0}-{1}", _productName, _serialNumber)
        End Get
    End Property
    Public ReadOnly Property vendorName() As String
        Get
            Return _vendorName
        End Get
    End Property
    Protected Friend _vendorName As String

    Public ReadOnly Property serialNumber() As String
        Get
            Return _serialNumber
        End Get
    End Property
    Protected Friend _serialNumber As String

    Public ReadOnly Property productName() As String
        Get
            Return _productName
        End Get
    End Property
    Protected Friend _productName As String

    Public ReadOnly Property vendorId() As Integer
        Get
            Return _vendorId
        End Get
    End Property
    Protected Friend _vendorId As Integer

    Public ReadOnly Property productId() As Integer
        Get
            Return _productId
        End Get
    End Property
    Protected Friend _productId As Integer

    Public ReadOnly Property lParam() As Integer
        Get
            Return _lParam
        End Get
    End Property
    Protected Friend _lParam As Integer

    Protected Friend _estadoConexion As estadosConexion

    ''' <summary>
    ''' Does nothing when the port is Nothing; otherwise it overwrites the port's _state based only
    ''' on _estadoConexion.
    ''' </summary>
    Protected Friend Sub checkPortState(ByVal hidPort As port)
        If hidPort Is Nothing Then Exit Sub

        Select Case _estadoConexion
            ' Connecting and both dump states count as opened here, just like CONECTADO, so only
            ' DESCONECTADO moves the port back to waiting for a USB connection.
            Case estadosConexion.CONECTADO, estadosConexion.CONECTANDO, estadosConexion.CONECTADO_PRIMERVOLCADO, estadosConexion.CONECTADO_VOLCADOCOMPLETO
                hidPort._state = portState.PORT_STATES._OPENED
            Case estadosConexion.DESCONECTADO
                hidPort._state = portState.PORT_STATES._WAITING_USB_CONNECTION
        End Select
    End Sub

End Class
