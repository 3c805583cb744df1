Imports System.Threading
Imports HidSharp

''' <summary>
''' USB HID layer built on HidSharp. Its worker looks every second for the connected HID device of
''' each hidDevice by vendor and product id, opens it and reads its input reports on a thread of
''' its own until the device is lost.
''' </summary>
Public Class usbhid
    ''' <summary>
    ''' Information of every device opened now; an entry leaves when its device is lost.
    ''' </summary>
    Public Shared detected_devices As New List(Of hidDevice_information)
    Public ReadOnly worker As New hidWorker

    Public Sub New()
        Dim t As New Thread(AddressOf worker.buscar) With {.IsBackground = True}
        t.Start()
    End Sub

    Public Shared Function hidDevices() As hidDevice()
        Return dispositivo.dispositivos_copia().OfType(Of hidDevice).ToArray
    End Function

    Public Class hidWorker
        Private streams As New Dictionary(Of hidDevice_information, HidStream)

        ''' <summary>
        ''' bytes(0) is the report id. Nothing is sent while the device is not opened.
        ''' </summary>
        Public Sub Write(information As hidDevice_information, bytes() As Byte)
            Dim s As HidStream = Nothing
            SyncLock streams
                If Not streams.TryGetValue(information, s) Then Return
            End SyncLock
            s.Write(bytes)
        End Sub

        Friend Sub buscar()
            Do
                For Each d In hidDevices()
                    SyncLock streams
                        If streams.ContainsKey(d.information) Then Continue For
                    End SyncLock
                    Dim s As HidStream = Nothing
                    Dim dev = DeviceList.Local.GetHidDeviceOrNull(d.information.vendorId, d.information.productId)
                    If dev IsNot Nothing AndAlso dev.TryOpen(s) Then conectar(d, dev, s)
                Next
                Thread.Sleep(1000)
            Loop
        End Sub

        Private Sub conectar(d As hidDevice, dev As HidSharp.HidDevice, s As HidStream)
            With d.information
                ._lParam = dev.DevicePath.GetHashCode
                ._vendorName = texto(AddressOf dev.GetManufacturer)
                ._productName = texto(AddressOf dev.GetProductName)
                ._serialNumber = texto(AddressOf dev.GetSerialNumber)
            End With
            s.ReadTimeout = Timeout.Infinite
            SyncLock streams
                streams(d.information) = s
            End SyncLock
            detected_devices.Add(d.information)
            d._raiseevent(hidDevice.codigoEventos.evento_plugged)
            d.estadoConexion = hidDevice_information.estadosConexion.CONECTADO_PRIMERVOLCADO
            Dim t As New Thread(Sub() leer(d, s)) With {.IsBackground = True}
            t.Start()
        End Sub

        ''' <summary>
        ''' Any failure, the device being unplugged among them, closes the stream; the next search
        ''' opens the device again.
        ''' </summary>
        Private Sub leer(d As hidDevice, s As HidStream)
            Try
                Do
                    d.newBufferIn(s.Read())
                Loop
            Catch ex As Exception
                s.Dispose()
                SyncLock streams
                    streams.Remove(d.information)
                End SyncLock
                detected_devices.Remove(d.information)
                d.estadoConexion = hidDevice_information.estadosConexion.DESCONECTADO
                d._raiseevent(hidDevice.codigoEventos.evento_unplugged)
            End Try
        End Sub

        ''' <summary>
        ''' A device without the string (many have no serial number) gives "".
        ''' </summary>
        Private Shared Function texto(leerTexto As Func(Of String)) As String
            Try
                Return leerTexto()
            Catch ex As Exception
                Return ""
            End Try
        End Function
    End Class
End Class
