''' <summary>
''' Base for the protocol decoders, which receive raw bytes in processNewData and report outcomes by
''' raising newDataAvailable or checksumError through the protected helpers. The base constructor
''' calls initProtocolData, so a subclass's setup runs before its own field initializers and
''' constructor body. A shared list caches one instance each of protocolo_ascii_fenreto and
''' protocolo_usb_bin. It is filled the first time getProtocolos or getProtocolo runs, and
''' getProtocolo returns the cached instance whose protocolo matches the requested id.
''' </summary>
Public MustInherit Class Protocol
    Public MustOverride ReadOnly Property protocolo As PROTOCOLOS
    Enum PROTOCOLOS As Byte
        _binario7bits
        _ascii
        _ascii_fenreto
        _usb_binario
        _can_obdii
        _can_j1939
        _can_iescan
        _can_unkown
        _can_toyota_a1
        _CUSTOM
    End Enum
    Protected MustOverride Sub initProtocolData()
    Enum processNewData_results
        OK
        DEVICE_PROCESS
        DO_NOT_CLEAR_NEXT_PROCESSOR
    End Enum
    Public MustOverride Function processNewData(ByVal rxBuffer As Byte(), ByVal cantidad As Integer) As processNewData_results

    Public Sub New()
        ' This runs inside the base constructor, so a subclass's field initializers have not run
        ' yet when its override executes.
        initProtocolData()
    End Sub

    Public Event newDataAvailable(ByRef data As Byte())
    Protected Friend Sub sendNewDataAvailableEvent(ByRef data As Byte())
        RaiseEvent newDataAvailable(data)
    End Sub
    Public Event checksumError()
    Protected Friend Sub sendChecksumErrorEvent()
        RaiseEvent checksumError()
    End Sub

    Public Overrides Function ToString() As String
        ' The display text is the enum member name, for example "_ascii_fenreto".
        Return protocolo.ToString
    End Function


    ' ############################
    ' ###### Shared obtain methods
    Private Shared _protocolos As New List(Of Protocol)
    Public Shared Function getProtocolos() As Protocol()
        Dim cuantos As Integer = _protocolos.Count
        ' One instance of each protocol built without arguments; the others need the device model.
        If cuantos = 0 Then _protocolos.AddRange({New protocolo_ascii_fenreto, New protocolo_usb_bin})

        Return _protocolos.ToArray
    End Function
    Public Shared Function getProtocolo(id As PROTOCOLOS) As Protocol
        If _protocolos.Count = 0 Then getProtocolos()
        Dim temp() As Protocol = _protocolos.Where(Function(x As Protocol) x.protocolo = id).ToArray
        If temp Is Nothing Then Return Nothing
        If temp.Count < 1 Then Return Nothing
        ' If several cached protocols report the same id, the first one added wins.
        Return temp(0)
    End Function

End Class
