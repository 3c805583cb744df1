Imports System.Text
Imports comunicaciones
Imports comunicaciones.protocolo_usb_bin

Public Class comunicaciones_tests

    ' (address, value) of every variable handed to the delegate, as Pb401LoadCell.procesaVariables reads them.
    Private variables As New List(Of Tuple(Of Byte, UShort))
    ''' <summary>
    ''' Records each variable's address together with the value extraeUSHORT reads at index, then
    ''' moves the address on by one for the next call.
    ''' </summary>
    Private Function procesaVariables(ByRef data() As Byte, ByRef index As UShort, ByRef address As Byte) As Boolean
        variables.Add(Tuple.Create(address, binario7bits.extraeUSHORT(data, index)))
        address += 1
        Return True
    End Function

    ' Frames through processNewData, each reaching newDataAvailable, then procesaPaqueteRecibido as the device does.
    Private Function b7_recibe(frame() As Byte) As Boolean
        ' The handler runs inside processNewData, so ok holds the parse result when processNewData
        ' returns. It stays False if no complete frame with a good checksum arrives.
        Dim p As New binario7bits("B", "0")
        Dim ok As Boolean = False
        AddHandler p.newDataAvailable, Sub(ByRef d As Byte()) ok = p.procesaPaqueteRecibido(d, AddressOf procesaVariables)
        p.processNewData(frame, frame.Length)
        Return ok
    End Function

    <Fact>
    Public Sub binario7bits_request_bytes()
        ' &H82 opens the frame and &H83 closes it. 'B' and '0' come from the constructor and 'R'
        ' is the request. &H46 is the checksum: the low 7 bits of &H82 + &H42 + &H30 + &H52 = 326,
        ' which is 70.
        Assert.Equal(New Byte() {&H82, &H42, &H30, &H52, &H46, &H83}, New binario7bits("B", "0").sendDataRequest().ToArray)
    End Sub

    <Fact>
    Public Sub binario7bits_reply_split_over_two_reads()
        Dim p As New binario7bits("B", "0")
        Dim frames As New List(Of Byte())
        AddHandler p.newDataAvailable, Sub(ByRef d As Byte()) frames.Add(d)
        ' Only the first count bytes of each buffer are used, so the trailing &H0 and &H99 are
        ' dropped. The &H1 before &H82 is not part of the frame, and the two reads yield exactly
        ' one frame.
        p.processNewData(New Byte() {&H1, &H82, &H42, &H30, &H0}, 4)
        p.processNewData(New Byte() {&H41, &H35, &H83, &H99}, 3)
        Assert.Equal(New Byte() {&H82, &H42, &H30, &H41, &H35, &H83}, Assert.Single(frames))
    End Sub

    <Fact>
    Public Sub binario7bits_bad_checksum_raises_checksumError()
        Dim p As New binario7bits("B", "0")
        Dim errores As Integer = 0, frames As Integer = 0
        AddHandler p.checksumError, Sub() errores += 1
        AddHandler p.newDataAvailable, Sub(ByRef d As Byte()) frames += 1
        ' &H36 stands where the checksum is &H35 (309 − 256 = 53), so checksumError fires and no
        ' frame is passed on.
        p.processNewData(New Byte() {&H82, &H42, &H30, &H41, &H36, &H83}, 6)
        Assert.Equal(1, errores)
        Assert.Equal(0, frames)
    End Sub

    <Fact>
    Public Sub binario7bits_pb401_payload_gives_four_cells()
        ' After 'W', the 0 is the group's address. Each value then takes three 7-bit bytes, high
        ' first: 00 60 39 is 96·128 + 57 = 12345, and 01 00 02 is 16384 + 2 = 16386. &H80 ends the
        ' group.
        Assert.True(b7_recibe(New Byte() {&H82, &H42, &H30, &H57, &H0, &H0, &H60, &H39, &H0, &H0, &H64, &H1, &H0, &H2, &H0, &H1, &H0, &H80, &H4C, &H83}))
        Assert.Equal({12345US, 100US, 16386US, 128US}, variables.Select(Function(v) v.Item2))
        Assert.Equal({CByte(0), CByte(1), CByte(2), CByte(3)}, variables.Select(Function(v) v.Item1))
    End Sub

    <Fact>
    Public Sub binario7bits_reads_second_W_group_and_not_a_W_checksum()
        ' Groups at addresses 0 and 2; the checksum of this frame is 'W' (&H57).
        Assert.True(b7_recibe(New Byte() {&H82, &H42, &H30, &H57, &H0, &H0, &H0, &H5, &H80, &H57, &H2, &H0, &H0, &H2E, &H80, &H57, &H83}))
        ' The second group starts at address 2 and holds 00 00 2E = 46. The byte sum of the frame
        ' is 727, whose low 7 bits are 87.
        Assert.Equal({Tuple.Create(CByte(0), 5US), Tuple.Create(CByte(2), 46US)}, variables)
    End Sub

    <Fact>
    Public Sub checksums_over_more_than_255_bytes()
        Dim unos = Enumerable.Repeat(CByte(1), 300).ToArray
        ' With 300 data bytes, both sums pass 255 and only their low 7 bits are kept. The binary
        ' sum 130 + 66 + 48 + 82 + 300 = 626 gives &H72; the ASCII sum 66 + 48 + 82 + 300 = 496
        ' gives &H70.
        Assert.Equal(&H72, New binario7bits("B", "0").sendDataRequest(unos)(304))
        Assert.Equal(&H70, New protocolo_ascii("B", "0").sendDataRequest(unos)(303))
        Dim wm = New protocolo_ascii_fenreto().sendWriteMemory(2, 1, 0, New Byte(127) {}, 0, 128).ToArray
        ' The frame is ':' plus 6 header digits, 'WM', '1;', '0', '=', 256 hex digits, ';', 2
        ' checksum digits and LF, which makes 273 bytes. The zero data add 48·256, a multiple of
        ' 256, so the checksum comes from the other characters alone.
        Assert.Equal(273, wm.Length)
        Assert.Equal("DB" & vbLf, Encoding.ASCII.GetString(wm, 270, 3))
    End Sub

    <Fact>
    Public Sub protocolo_ascii_framing()
        Dim p As New protocolo_ascii("B", "0")
        ' The ASCII request has no &H82/&H83 framing and ends with LF. &H44 is the low 7 bits of
        ' 66 + 48 + 82 = 196.
        Assert.Equal(New Byte() {&H42, &H30, &H52, &H44, &HA}, p.sendDataRequest().ToArray)
        Dim frames As New List(Of String)
        AddHandler p.newDataAvailable, Sub(ByRef d As Byte()) frames.Add(Encoding.ASCII.GetString(d))
        ' A frame ends at LF, so the second frame is completed only by the next call.
        p.processNewData(Encoding.ASCII.GetBytes("B0A" & vbLf & "B0"), 6)
        p.processNewData(Encoding.ASCII.GetBytes("N" & vbLf), 2)
        Assert.Equal({"B0A" & vbLf, "B0N" & vbLf}, frames)
        ' Two 7-bit bytes past 255 read whole.
        Assert.Equal(300US, protocolo_ascii.extraeBYTE(New Byte() {2, 44}, 0S))
    End Sub

    <Fact>
    Public Sub fenreto_builders()
        Dim p As New protocolo_ascii_fenreto
        Dim texto = Function(l As List(Of Byte)) Encoding.ASCII.GetString(l.ToArray)
        ' The checksum is the sum of the characters after ':', modulo 256, written as hex:
        ' "010200RF" sums to 443, which gives BB. The pair after 0102 counts from 00 to 05 across
        ' the calls on one instance.
        Assert.Equal(":010200RFBB" & vbLf, texto(p.sendReadFirmware(2)))
        Assert.Equal(":010201RVtemp;BD" & vbLf, texto(p.sendReadVariable(2, "temp")))
        Assert.Equal(":010202WVtemp=25;67" & vbLf, texto(p.sendWriteVariable(2, "temp", "25")))
        Assert.Equal(":010203RM1;1A0;10;AA" & vbLf, texto(p.sendReadMemory(2, 1, &H1A0, 16)))
        Assert.Equal(":010204WM1;1A0=AB05;39" & vbLf, texto(p.sendWriteMemory(2, 1, &H1A0, {&HAB, &H5}, 0, 2)))
        Assert.Equal(":010205EM1;1A0;2;70" & vbLf, texto(p.sendEraseMemory(2, 1, &H1A0, 2)))
    End Sub

    <Fact>
    Public Sub fenreto_reply_events()
        Dim p As New protocolo_ascii_fenreto
        Dim eventos As New List(Of String)
        AddHandler p.newDataAvailable, Sub(ByRef d As Byte()) Assert.True(p.procesaPaqueteRecibido(d, Nothing))
        AddHandler p.newVarValue, Sub(var, value) eventos.Add(var & "=" & value)
        AddHandler p.newMemValue, Sub(memId, start, value) eventos.Add("rm " & memId & " " & start & " " & BitConverter.ToString(value))
        AddHandler p.memWritten, Sub(memId, start, value) eventos.Add("wm " & memId & " " & start & " " & BitConverter.ToString(value))
        AddHandler p.memErase_resp, Sub(memId, start, mode, result) eventos.Add("em " & memId & " " & start & " " & mode & " " & result.ToString)
        Dim replies = ":020100rf1;2;3;00" & vbLf & ":020101rvtemp=25;hum=40;00" & vbLf & ":020102rm1;A0=0102FF;00" & vbLf &
                      ":020103wm1;A0=0A;00" & vbLf & ":020104em1;A0;2;1;00" & vbLf
        ' One call carries five LF-terminated replies, and each raises newDataAvailable. rf 1;2;3
        ' becomes version 1.2.3, the hex start A0 arrives as 160, and erase result 1 becomes
        ' MEMORY_ERASE_RESULT_IN_PROGRESS.
        p.processNewData(Encoding.ASCII.GetBytes(replies), replies.Length)
        Assert.Equal(New Version(1, 2, 3), p.version)
        Assert.Equal({"temp=25", "hum=40", "rm 1 160 01-02-FF", "wm 1 160 0A", "em 1 160 2 MEMORY_ERASE_RESULT_IN_PROGRESS"}, eventos)
    End Sub

    <Fact>
    Public Sub usb_bin_commands()
        Dim p As New protocolo_usb_bin
        ' Byte 0 is the report id 0, and byte 1 is 1 in queries, 2 in sets and 3 in device
        ' replies. query_memory_read adds memory 2, then the address &H1000 and the length 100 as
        ' four little-endian bytes each.
        Assert.Equal(New Byte() {0, 1, 1, 1}, p.query_system_firmwareversion)
        Assert.Equal(New Byte() {0, 1, 4, 1, 2, 0, &H10, 0, 0, 100, 0, 0, 0}, p.query_memory_read(2, &H1000, 100))
        Assert.Equal(New Byte() {0, 2, 5, 7, 0, 9, 8}, p.set_var(7, {9, 8}))
        Assert.Equal(New Byte() {0, 2, 1, 2, 2}, p.set_cmd_data_mode_data)
    End Sub

    <Fact>
    Public Sub usb_bin_version_response()
        Dim p As New protocolo_usb_bin
        Dim actualizada As Boolean = False
        AddHandler p.version_updated, Sub() actualizada = True
        Dim r(62) As Byte
        ' This is a reply (3) to query 1,1 in a 63-byte buffer. Bytes 5 to 10 hold the firmware
        ' and then the hardware version, each as hi, me, lo, and "ABC" from byte 13 on is the
        ' name.
        Array.Copy(New Byte() {0, 3, 1, 1, 0, 1, 2, 3, 4, 5, 6, 2, 1, &H41, &H42, &H43}, r, 16)
        Assert.Equal(Protocol.processNewData_results.OK, p.processNewData(r, 63))
        Assert.True(actualizada)
        Assert.Equal({1, 2, 3, 4, 5, 6}, {p.version.fw_version_hi, p.version.fw_version_me, p.version.fw_version_lo, p.version.hw_version_hi, p.version.hw_version_me, p.version.hw_version_lo}.Select(Function(b) CInt(b)))
        Assert.Equal(PROTOCOLO_USB_BINARIO_APP_MODES.APP, p.version.mode)
        Assert.Equal(PROTOCOLO_USB_BINARIO_CMD_DATA_MODES.COMMAND, p.cmd_data_mode)
        Assert.Equal("ABC", p.version.name_string)
    End Sub

    <Fact>
    Public Sub usb_bin_memory_read_response()
        Dim p As New protocolo_usb_bin
        Dim eventos As New List(Of String)
        AddHandler p.mem_read_response, Sub(result, progress, newData, address, cmd) eventos.Add(result.ToString & " " & progress & " " & Hex(address) & " " & If(cmd Is Nothing, "-", BitConverter.ToString(cmd)))
        ' The request must be sent first so that the buffers that follow are read as memory data.
        ' The header reply reports 0, the 64-byte chunk reports 64 at &H1000, and 36 more bytes
        ' report 100 at &H1040 with no command.
        p.query_memory_read(2, &H1000, 100)
        p.processNewData({0, 3, 4, 1, 0}, 5)
        p.processNewData(New Byte(63) {}, 64)
        p.processNewData(New Byte(63) {}, 36)
        Assert.Equal({"OK 0 0 00-04-04-01", "OK 64 1000 00-04-04-01", "OK 100 1040 -"}, eventos)
        ' The read is over: the next buffer is a reply again.
        Assert.Equal(Protocol.processNewData_results.DEVICE_PROCESS, p.processNewData({0, 1, 4, 1, 0}, 5))
    End Sub

    <Fact>
    Public Sub usb_bin_download()
        Dim p As New protocolo_usb_bin
        Dim app = Enumerable.Range(0, 70).Select(Function(i) CByte(i)).ToArray
        Dim enviados As New List(Of Byte())
        Dim fin As String = ""
        AddHandler p.downloading, Sub(id, progress, cmd) enviados.Add(cmd)
        AddHandler p.download_finished, Sub(id, progress, result) fin = id & " " & progress & " " & result.ToString
        ' The start command carries 1 (the id download_finished later reports), four zero bytes,
        ' and the length 70 as a little-endian Int32. It is returned to the caller and is not
        ' raised through downloading.
        Assert.Equal(New Byte() {0, 2, 2, 2, 1, 0, 0, 0, 0, 70, 0, 0, 0}, p.set_boot_download_app(app))
        For n = 0 To 3
            ' Each acknowledgement sends the next chunk, with 32, 32 and 6 data bytes after a
            ' 13-byte header. The fourth acknowledgement finishes the download with id 1, progress
            ' 100 and OK.
            p.processNewData({0, 3, 2, 2, 1, 0, 0, 0, 0, 0}, 10)
        Next
        Assert.Equal({45, 45, 19}, enviados.Select(Function(c) c.Length))
        Assert.Equal(New Byte() {0, 2, 2, 2, 1, 3, 0, 0, 0, 6, 0, 0, 0, 64, 65, 66, 67, 68, 69}, enviados(2))
        Assert.Equal("1 100 OK", fin)
    End Sub

    <Fact>
    Public Sub protocol_registry()
        ' The registry holds two protocols. The fenreto protocol comes first and is returned as
        ' that same instance, and binario7bits is not registered.
        Dim todos = Protocol.getProtocolos()
        Assert.Equal(2, todos.Length)
        Assert.IsType(Of protocolo_usb_bin)(Protocol.getProtocolo(Protocol.PROTOCOLOS._usb_binario))
        Assert.Same(todos(0), Protocol.getProtocolo(Protocol.PROTOCOLOS._ascii_fenreto))
        Assert.Null(Protocol.getProtocolo(Protocol.PROTOCOLOS._binario7bits))
    End Sub

    <Fact>
    Public Sub state_texts_from_resources()
        ' port and dispositivo hold a WPF Window and don't load under Mono: read their resources by the names they use.
        Dim asm = GetType(Protocol).Assembly
        ' The resource keys are the enum member names as text, such as "_OPENED".
        Assert.Equal("Abierto", New localizer("Comunicaciones.port_strings", asm).GetString(portState.PORT_STATES._OPENED.ToString))
        Assert.Equal("Esperando conexión USB", New localizer("Comunicaciones.port_strings", asm).GetString("_WAITING_USB_CONNECTION"))
        Assert.Equal("No conectado", New localizer("comunicaciones.dispositivo_strings", asm).GetString("no_conectado"))
    End Sub

End Class
