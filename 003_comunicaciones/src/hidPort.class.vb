' Adapts a HID device to the generic port base class, so the protocol layer can send and receive
' through it like any other port. Incoming reports arrive through hidPort_DataReceived, which
' fills the inherited 64-byte receive buffer and raises the base new-data event. Outgoing data
' goes through transmit to the shared USB HID worker. Opening only reaches the opened state when
' the wrapped device is already connected, and transmit refuses to send in any other state.
Imports System.IO.Ports
Public Class hidPort
    Inherits port

    Private _hidDevice As hidDevice = Nothing
    Private _portName As String = "hid"
    Private _addLenAtStart As Boolean = False


    Public Sub New(ByRef hidDevice As hidDevice)
        _hidDevice = hidDevice
        init()
    End Sub

    Private Sub init()
        ' Sized for 64 bytes; hidPort_DataReceived copies count - 1 bytes here, so a report with
        ' count above 65 makes Array.Copy throw.
        bytesRecibidos = New Byte(63) {}
    End Sub

    Public Property hidDevice As hidDevice
        Get
            Return _hidDevice
        End Get
        Set(value As hidDevice)
            _hidDevice = value
        End Set
    End Property

    Protected Friend Overrides Property _state As portState.PORT_STATES
        Get
            Return MyBase.__state
        End Get
        Set(value As portState.PORT_STATES)
            ' The state-changed event fires only when the requested value differs from the stored
            ' one. The stored value is then replaced by the resulting state, so a request for
            ' _OPEN ends as _OPENED or _WAITING_USB_CONNECTION, and a request for _CLOSE ends as
            ' _CLOSED.
            If Not (MyBase.__state = value) Then
                MyBase.__state = value

                Select Case MyBase.__state
                    Case portState.PORT_STATES._OPEN
                        MyBase.__state = portState.PORT_STATES._WAITING_USB_CONNECTION
                        If _hidDevice IsNot Nothing Then
                            Select Case _hidDevice.estado
                                Case dispositivo.ESTADOS._CONNECTED
                                    MyBase.__state = portState.PORT_STATES._OPENED
                            End Select
                        End If
                    Case portState.PORT_STATES._CLOSE
                        MyBase.__state = portState.PORT_STATES._CLOSED
                End Select

                raise_portStateChanged()
            End If
        End Set
    End Property

    Public Property portName() As String
        Get
            Return _portName
        End Get
        Set(value As String)
            _portName = value
        End Set
    End Property

    Public Property addLenAtStart As Boolean
        Get
            Return _addLenAtStart
        End Get
        Set(value As Boolean)
            _addLenAtStart = value
        End Set
    End Property

    Public Sub hidPort_DataReceived(buffer() As Byte, count As Integer)
        ' The first byte of each report is skipped: for a 65-byte report, bytes 1 to 64 land at
        ' positions 0 to 63 and the count becomes 64.
        cantidadBytesRecibidos = count - 1
        Array.Copy(buffer, 1, bytesRecibidos, 0, count - 1)
        raise_newDataArrived()
    End Sub


    Public Overrides Function transmit(buffer() As Byte, offset As Integer, count As Integer) As Boolean
        If _hidDevice Is Nothing OrElse comunicaciones.hidDevice._usbhid Is Nothing Then
            Return False
        End If

        Select Case MyBase.__state
            Case portState.PORT_STATES._OPENED

                ' Built report: a zero byte, then the length byte when addLenAtStart is set, then
                ' the payload; sending 3 bytes with the flag set gives 0, 3 and the three bytes.
                Dim l As New List(Of Byte)

                l.Add(0) ' el primer byte es siempre cero, si no quicky lo ignora
                ' CByte throws OverflowException when count is above 255. Only the count bytes
                ' from offset are appended.
                If _addLenAtStart Then
                    l.Add(CByte(count))
                End If
                l.AddRange(buffer.Skip(offset).Take(count))

                comunicaciones.hidDevice._usbhid.worker.Write(_hidDevice.information, l.ToArray)
                Return True
            Case Else
                Return False
        End Select
    End Function

    Public Overrides Function ToString() As String
        Return _portName
    End Function
End Class
