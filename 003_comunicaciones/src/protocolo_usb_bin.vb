' Implements a binary request/response protocol over a byte stream. The builder functions return
' command packets for the caller to send, and processNewData parses incoming packets and reports
' the outcome through events. Every packet starts with msg_number, a message type, a command and
' usually a subcommand, so received bytes 1, 2 and 3 pick the handler. Two operations take several
' steps. In a firmware download, each OK download reply makes the class build the next packet and
' hand it out through the downloading event. In a memory read, a query is followed by raw data
' chunks that a temporary handler stored in next_newData_processor consumes. Both flows keep their
' progress in _sent_bytes, _total_bytes, _sec_number and _memory, so starting a new one resets the
' counters of the one in progress.
Imports System
Imports System.IO.Ports
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Text
Imports Microsoft.VisualBasic

Public Class protocolo_usb_bin : Inherits Protocol

    ''' <summary>
    ''' Message type byte, found at index 1 of every packet; processNewData parses only RESPONSE and
    ''' passes every other type on.
    ''' </summary>
    Public Enum PROTOCOLO_USB_BINARIO_MSG_TYPES As Byte
        QUERY = &H1
        _SET = &H2
        RESPONSE = &H3
        EXECUTE = &H4
    End Enum
    ''' <summary>
    ''' Command byte at index 2; every value listed here has its own handle_response_ method in
    ''' processNewData.
    ''' </summary>
    Public Enum PROTOCOLO_USB_BINARIO_CMDS As Byte

        SYSTEM = &H1
        BOOT = &H2
        DATA = &H3
        MEM = &H4
        VAR = &H5
    End Enum
    ''' <summary>
    ''' SYSTEM subcommands at byte 3; their responses update the version, update the cmd/data mode
    ''' or report the reset result.
    ''' </summary>
    Public Enum PROTOCOLO_USB_BINARIO_CMDS_SYSTEM As Byte
        VERSION = &H1
        CMD_DATA = &H2
        SYSTEM_RESET = &H3
    End Enum
    Public Enum PROTOCOLO_USB_BINARIO_CMDS_BOOT As Byte
        _ERASE = &H1
        DOWNLOAD = &H2
    End Enum
    ''' <summary>
    ''' Object identifier placed at index 4 of the boot erase and download packets.
    ''' </summary>
    Public Enum PROTOCOLO_USB_BINARIO_CMDS_BOOT_OBJECTS As Byte
        APP = &H1
    End Enum
    Public Enum PROTOCOLO_USB_BINARIO_CMDS_MEM As Byte
        MEM_READ = &H1
        MEM_WRITE = &H2
        MEM_ERASE = &H3
        MEM_READY_WE = &H4
    End Enum
    Public Enum PROTOCOLO_USB_BINARIO_APP_MODES As Byte
        BOOTLOADER = &H1
        APP = &H2
    End Enum
    Public Enum PROTOCOLO_USB_BINARIO_CMD_DATA_MODES As Byte
        COMMAND = &H1
        DATA = &H2
    End Enum

    ''' <summary>
    ''' Result codes read from response packets; the download and memory-read flows treat OK (zero)
    ''' as their only success value.
    ''' </summary>
    Public Enum PROTOCOLO_USB_BINARIO_ERROR_CODES As Byte
        OK = &H0
        NOT_SPECIFIED = &H1
        NOT_IMPLEMENTED = &H2
        HAL_NOT_IMPLEMENTED = &H3
        NOT_VALID_IN_CURRENT_MODE = &H4
        PARAMETER = &HA
        CRC = &H14
        HARDWARE_VERSION = &H15
        NOT_READY = &H1E
        BUSY = &H1F
        UNKNOWN = &HFF
    End Enum

    ''' <summary>
    ''' Filled from a VERSION response. Bytes 5 to 10 hold the three firmware and three hardware
    ''' version parts, byte 11 the mode, and bytes 13 onward the name.
    ''' </summary>
    Public Structure PROTOCOLO_USB_BINARIO_VERSION
        Public fw_version_hi As Byte
        Public fw_version_me As Byte
        Public fw_version_lo As Byte
        Public hw_version_hi As Byte
        Public hw_version_me As Byte
        Public hw_version_lo As Byte
        Public mode As PROTOCOLO_USB_BINARIO_APP_MODES
        Public name_string As String
    End Structure

    ''' <summary>
    ''' query_memory_read fixes the required_ fields. current_count and current_address then advance
    ''' by each received chunk until current_count reaches required_count.
    ''' </summary>
    Public Structure PROTOCOLO_USB_BINARIO_MEMORY
        Public required_mem_id As Byte
        Public required_start_address As UInt32
        Public required_count As UInt32
        Public current_address As UInt32
        Public current_count As UInt32
    End Structure

    ''' <summary>
    ''' Number of bytes read for the name in a VERSION response, so such a response must be at least
    ''' 13 + 50 = 63 bytes long.
    ''' </summary>
    Public Const UB_VERSION_NAME_STRING_MAX_LEN As Integer = 50

    Private _msg_number As Byte = 0
    Private _version As PROTOCOLO_USB_BINARIO_VERSION
    Private _cmd_data_mode As PROTOCOLO_USB_BINARIO_CMD_DATA_MODES
    ''' <summary>
    ''' Largest data slice per download packet after the header packet; a 70-byte image goes out as
    ''' slices of 32, 32 and 6 bytes.
    ''' </summary>
    Const DOWNLOAD_OBJECT_MAX_PACKET_SIZE As Integer = 32
    ''' <summary>
    ''' Counts the image bytes already packed into download packets, not the bytes the device has
    ''' confirmed.
    ''' </summary>
    Private _sent_bytes As UInt32 = 0
    Private _total_bytes As UInt32 = 0
    ''' <summary>
    ''' Sequence number written into each download packet; 0 marks the header packet that carries
    ''' the total size instead of data.
    ''' </summary>
    Private _sec_number As UInt32 = 0
    Private _memory As PROTOCOLO_USB_BINARIO_MEMORY

    '' Events
    Event version_updated()
    Event cmd_data_mode_updated()
    Event erase_result(object_id As Byte, result As PROTOCOLO_USB_BINARIO_ERROR_CODES)
    Event downloading(ByVal object_id As Byte, ByVal progress As Single, ByVal send_command As Byte())
    Event download_finished(ByVal object_id As Byte, ByVal progress As Single, ByVal result As PROTOCOLO_USB_BINARIO_ERROR_CODES)
    Event data_response(ByRef rxBuffer As Byte())
    Event mem_read_response(result As PROTOCOLO_USB_BINARIO_ERROR_CODES, progress As Single, newData As Byte(), address As UInt32, send_command As Byte())
    Event mem_ready_we_response(result As PROTOCOLO_USB_BINARIO_ERROR_CODES)
    Event mem_erase_response(result As PROTOCOLO_USB_BINARIO_ERROR_CODES)
    Event get_var_response(result As PROTOCOLO_USB_BINARIO_ERROR_CODES, var_id As Byte, ByVal data As Byte())
    Event error_response(comand As PROTOCOLO_USB_BINARIO_CMDS, subcomand As Object, result As PROTOCOLO_USB_BINARIO_ERROR_CODES)

    ''' <summary>
    ''' While this is set, processNewData hands the whole buffer to it without reading any header
    ''' bytes. processNewData clears it afterwards unless the handler returns
    ''' DO_NOT_CLEAR_NEXT_PROCESSOR.
    ''' </summary>
    Protected Friend next_newData_processor As Func(Of Byte(), Integer, processNewData_results) = Nothing   ' se utiliza para saber si el siguiente mensaje recibido es un tipo especial y no un comando completo.    

    Public Overrides ReadOnly Property protocolo As PROTOCOLOS
        Get
            Return PROTOCOLOS._usb_binario
        End Get
    End Property

    ''' <summary>
    ''' Byte echoed at index 0. This class never changes it, so the caller sets it before building a
    ''' packet if it wants distinct numbers.
    ''' </summary>
    Public Property msg_number As Byte
        Get
            Return _msg_number
        End Get
        Set(value As Byte)
            _msg_number = value
        End Set
    End Property

    Public ReadOnly Property version As PROTOCOLO_USB_BINARIO_VERSION
        Get
            Return _version
        End Get
    End Property

    Public ReadOnly Property cmd_data_mode As PROTOCOLO_USB_BINARIO_CMD_DATA_MODES
        Get
            Return _cmd_data_mode
        End Get
    End Property

    Public ReadOnly Property sec_number As UInt32
        Get
            Return _sec_number
        End Get
    End Property

    Public ReadOnly Property memory As PROTOCOLO_USB_BINARIO_MEMORY
        Get
            Return _memory
        End Get
    End Property

    ''' <summary>
    ''' Returns OK when the buffer was consumed here. Returns DEVICE_PROCESS when the buffer is not
    ''' a response or carries an unknown command, leaving it to other handling. A pending raw-data
    ''' handler takes precedence over header parsing.
    ''' </summary>
    Public Overrides Function processNewData(rxBuffer As Byte(), cantidad As Integer) As processNewData_results
        Dim result As processNewData_results

        '' Realizo el proceso que espera el caller para el procesamiento del nuevo buffer provisto, caso contrario realizo el procesamiento normal del protocolo binario (nuevo comando)
        If next_newData_processor IsNot Nothing Then
            Dim processor_result As processNewData_results = next_newData_processor.Invoke(rxBuffer, cantidad)
            ' The memory read handler rearms itself and returns DO_NOT_CLEAR_NEXT_PROCESSOR;
            ' without this check its fresh assignment would be wiped here.
            If processor_result <> processNewData_results.DO_NOT_CLEAR_NEXT_PROCESSOR Then
                next_newData_processor = Nothing
            End If

            result = processNewData_results.OK
        Else

            ' Byte 0 is the echoed msg_number and is not checked against any sent value.
            Dim msg_type As PROTOCOLO_USB_BINARIO_MSG_TYPES = rxBuffer(1)

            If (msg_type = PROTOCOLO_USB_BINARIO_MSG_TYPES.RESPONSE) Then
                Dim comand = CType(rxBuffer(2), PROTOCOLO_USB_BINARIO_CMDS)
                Select Case comand
                    Case PROTOCOLO_USB_BINARIO_CMDS.SYSTEM
                        handle_response_system(rxBuffer)
                    Case PROTOCOLO_USB_BINARIO_CMDS.BOOT
                        handle_response_boot(rxBuffer)
                    Case PROTOCOLO_USB_BINARIO_CMDS.MEM
                        handle_response_mem(rxBuffer)
                    Case PROTOCOLO_USB_BINARIO_CMDS.VAR
                        handle_response_var(rxBuffer)
                    Case PROTOCOLO_USB_BINARIO_CMDS.DATA
                        handle_response_data(rxBuffer)
                    Case Else
                        Return processNewData_results.DEVICE_PROCESS
                End Select
            Else
                Return processNewData_results.DEVICE_PROCESS
            End If

            result = processNewData_results.OK
        End If

        Return result
    End Function

    ''' <summary>
    ''' Nothing to initialise, because the packet builders set all the state this class uses.
    ''' </summary>
    Protected Overrides Sub initProtocolData()

    End Sub

    Private Sub handle_response_system(ByRef rxBuffer As Byte())

        Dim subcommand = CType(rxBuffer(3), PROTOCOLO_USB_BINARIO_CMDS_SYSTEM)
        Select Case subcommand
            Case PROTOCOLO_USB_BINARIO_CMDS_SYSTEM.VERSION
                _version.fw_version_hi = rxBuffer(5)
                _version.fw_version_me = rxBuffer(6)
                _version.fw_version_lo = rxBuffer(7)
                _version.hw_version_hi = rxBuffer(8)
                _version.hw_version_me = rxBuffer(9)
                _version.hw_version_lo = rxBuffer(10)
                _version.mode = rxBuffer(11)
                _cmd_data_mode = rxBuffer(12)
                ' The name is a fixed 50-byte field; null padding is stripped, so a shorter name
                ' comes back without trailing zeros.
                Dim str As String = System.Text.Encoding.UTF8.GetString(rxBuffer, 13, UB_VERSION_NAME_STRING_MAX_LEN)
                str = str.Replace(vbNullChar, "")
                _version.name_string = String.Copy(str)

                ' Both events fire only after every field is updated, with the mode event first.
                RaiseEvent cmd_data_mode_updated()
                RaiseEvent version_updated()

            Case PROTOCOLO_USB_BINARIO_CMDS_SYSTEM.CMD_DATA
                _cmd_data_mode = rxBuffer(5)
                RaiseEvent cmd_data_mode_updated()
            ' The reset result at byte 4 goes out through error_response whatever its value, OK
            ' included.
            Case PROTOCOLO_USB_BINARIO_CMDS_SYSTEM.SYSTEM_RESET
                RaiseEvent error_response(rxBuffer(2), subcommand, rxBuffer(4))
        End Select
    End Sub

    ''' <summary>
    ''' Drives the download loop: each OK reply to a DOWNLOAD packet either produces the next packet
    ''' or ends the transfer.
    ''' </summary>
    Private Sub handle_response_boot(ByRef rxBuffer As Byte())

        Dim subcommand = CType(rxBuffer(3), PROTOCOLO_USB_BINARIO_CMDS_BOOT)
        Select Case subcommand
            Case PROTOCOLO_USB_BINARIO_CMDS_BOOT._ERASE
                RaiseEvent erase_result(rxBuffer(4), rxBuffer(5))
            Case PROTOCOLO_USB_BINARIO_CMDS_BOOT.DOWNLOAD
                ' The result sits after the object id at byte 4 and the four sequence bytes at 5
                ' to 8, matching the request layout.
                Dim rta = CType(rxBuffer(9), PROTOCOLO_USB_BINARIO_ERROR_CODES)
                If rta = PROTOCOLO_USB_BINARIO_ERROR_CODES.OK Then
                    ' Example with 70 bytes: after the header reply, packet 1 carries bytes 0-31
                    ' and progress is 100*32/70, about 45.7. Packets 2 and 3 bring _sent_bytes to
                    ' 64 and then 70. The reply to packet 3 finds 70 equal to 70 and raises
                    ' download_finished at 100.
                    If _sent_bytes < _total_bytes Then   '' Mientras sea menor, envio los otros comandos de descarga

                        ' Incremented before building, so the next packet is not taken for the
                        ' header with sequence 0.
                        _sec_number += 1
                        ' init False keeps the stored image and counters. Progress is computed
                        ' after this call, so it already counts the bytes inside send_command.
                        Dim send_command = set_boot_download_app(Nothing, False)
                        RaiseEvent downloading(rxBuffer(4), (100 * _sent_bytes) / _total_bytes, send_command)

                    Else    ''Significa que ya finalizó la descarga
                        RaiseEvent download_finished(rxBuffer(4), (100 * _sent_bytes) / _total_bytes, rxBuffer(9))
                    End If
                Else
                    ' Any non-OK reply ends the download with that code. The counters stay as they
                    ' are until the next call with init True.
                    RaiseEvent download_finished(rxBuffer(4), (100 * _sent_bytes) / _total_bytes, rxBuffer(9))
                End If
        End Select

    End Sub

    ''' <summary>
    ''' MEM_READ responses only confirm the query; the memory data itself arrives as raw chunks
    ''' handled by processNewData_exec_memory_read.
    ''' </summary>
    Private Sub handle_response_mem(ByRef rxBuffer As Byte())

        ' respuesta a un comando !
        Dim subcommand = CType(rxBuffer(3), PROTOCOLO_USB_BINARIO_CMDS_MEM)
        Select Case subcommand
            Case PROTOCOLO_USB_BINARIO_CMDS_MEM.MEM_READ
                Dim result = CType(rxBuffer(4), PROTOCOLO_USB_BINARIO_ERROR_CODES)

                Dim mem_read_fist_command As Byte() = Nothing
                If result = PROTOCOLO_USB_BINARIO_ERROR_CODES.OK Then
                    ' Builds the first EXECUTE packet and arms the raw-data handler, so the next
                    ' received buffer is taken as memory data. On an error result, the event gets
                    ' Nothing as the command.
                    mem_read_fist_command = exec_memory_read()
                End If

                RaiseEvent mem_read_response(result, 0, Nothing, 0, mem_read_fist_command)
            Case PROTOCOLO_USB_BINARIO_CMDS_MEM.MEM_READY_WE
                Dim result = CType(rxBuffer(4), PROTOCOLO_USB_BINARIO_ERROR_CODES)

                RaiseEvent mem_ready_we_response(result)
            Case PROTOCOLO_USB_BINARIO_CMDS_MEM.MEM_ERASE
                Dim result = CType(rxBuffer(4), PROTOCOLO_USB_BINARIO_ERROR_CODES)

                RaiseEvent mem_erase_response(result)
            Case Else
                ' Covers MEM_WRITE and any unknown subcommand.
                RaiseEvent error_response(rxBuffer(2), subcommand, rxBuffer(4))
        End Select

    End Sub

    ''' <summary>
    ''' Requires a buffer of at least 64 bytes, since 59 bytes are copied from index 5. Byte 3
    ''' carries the variable id here rather than a subcommand.
    ''' </summary>
    Private Sub handle_response_var(ByRef rxBuffer As Byte())

        Dim id As Byte = rxBuffer(3)
        Dim result As PROTOCOLO_USB_BINARIO_ERROR_CODES = rxBuffer(4)
        Dim data(58) As Byte
        Array.Copy(rxBuffer, 5, data, 0, 59)
        RaiseEvent get_var_response(result, id, data)

    End Sub

    ''' <summary>
    ''' Listeners get the whole packet, header included.
    ''' </summary>
    Private Sub handle_response_data(ByRef rxBuffer As Byte())
        RaiseEvent data_response(rxBuffer)
    End Sub

    ' ******************************************************************************************************************
    ' **** Generacion de paquetes y transmision
    ' ******************************************************************************************************************
    Public Overridable Function query_system_firmwareversion() As Byte()

        ' PRIMER BYTE DEL PAQUETE, SE UTILIZA PARA COORELACIONAR 
        ' LA RESPUESTA, EL PROTOCOLO DEVUELVE EN EL MISMO PAQUETE Y EN LA MISMA POSICION
        ' COMO SE ENVIO. 
        Dim paq As New List(Of Byte) From {msg_number, PROTOCOLO_USB_BINARIO_MSG_TYPES.QUERY, PROTOCOLO_USB_BINARIO_CMDS.SYSTEM, PROTOCOLO_USB_BINARIO_CMDS_SYSTEM.VERSION}
        Return paq.ToArray

    End Function

    Public Overridable Function execute_system_reset() As Byte()

        ' PRIMER BYTE DEL PAQUETE, SE UTILIZA PARA COORELACIONAR 
        ' LA RESPUESTA, EL PROTOCOLO DEVUELVE EN EL MISMO PAQUETE Y EN LA MISMA POSICION
        ' COMO SE ENVIO. 
        Return New List(Of Byte) From {msg_number, PROTOCOLO_USB_BINARIO_MSG_TYPES.EXECUTE, PROTOCOLO_USB_BINARIO_CMDS.SYSTEM, PROTOCOLO_USB_BINARIO_CMDS_SYSTEM.SYSTEM_RESET}.ToArray()
    End Function

    ''' <summary>
    ''' Address and count are appended as four bytes each, in BitConverter's host byte order. The
    ''' call also resets _memory, so later chunks are counted from zero starting at address.
    ''' </summary>
    Public Overridable Function query_memory_read(ByVal mem_id As Byte, ByVal address As UInt32, count As UInt32) As Byte()

        ' PRIMER BYTE DEL PAQUETE, SE UTILIZA PARA COORELACIONAR 
        ' LA RESPUESTA, EL PROTOCOLO DEVUELVE EN EL MISMO PAQUETE Y EN LA MISMA POSICION
        ' COMO SE ENVIO. 
        Dim paq As New List(Of Byte) From {msg_number, _
                                         PROTOCOLO_USB_BINARIO_MSG_TYPES.QUERY, _
                                         PROTOCOLO_USB_BINARIO_CMDS.MEM, _
                                         PROTOCOLO_USB_BINARIO_CMDS_MEM.MEM_READ, _
                                         mem_id}
        paq.AddRange(BitConverter.GetBytes(address))

        paq.AddRange(BitConverter.GetBytes(count))

        _memory.required_mem_id = mem_id
        _memory.required_start_address = address
        _memory.required_count = count
        _memory.current_address = address
        _memory.current_count = 0

        Return paq.ToArray

    End Function

    ''' <summary>
    ''' Each call rearms next_newData_processor, so any buffer received afterwards is taken as
    ''' memory data, whatever its content.
    ''' </summary>
    Public Overridable Function exec_memory_read() As Byte()

        ' PRIMER BYTE DEL PAQUETE, SE UTILIZA PARA COORELACIONAR 
        ' LA RESPUESTA, EL PROTOCOLO DEVUELVE EN EL MISMO PAQUETE Y EN LA MISMA POSICION
        ' COMO SE ENVIO. 
        Dim paq As New List(Of Byte)
        paq.Add(msg_number)
        paq.Add(PROTOCOLO_USB_BINARIO_MSG_TYPES.EXECUTE)
        paq.Add(PROTOCOLO_USB_BINARIO_CMDS.MEM)
        paq.Add(PROTOCOLO_USB_BINARIO_CMDS_MEM.MEM_READ)

        next_newData_processor = AddressOf processNewData_exec_memory_read

        Return paq.ToArray

    End Function

    ''' <summary>
    ''' Example with required_count 100 and 64-byte chunks: the first chunk makes current_count 64
    ''' and is reported at progress 64, at the start address, with the next command. The second
    ''' makes it 128, which is clamped to 100 and reported at progress 100 with no command, ending
    ''' the read.
    ''' </summary>
    Public Function processNewData_exec_memory_read(rxBuffer As Byte(), cantidad As Integer) As processNewData_results
        Dim result As processNewData_results

        ' cantidad may go past the requested count; the excess is accepted here and clamped below.
        _memory.current_count += cantidad

        If _memory.current_count < _memory.required_count Then
            Dim cmd_read As Byte() = exec_memory_read()
            next_newData_processor = AddressOf processNewData_exec_memory_read
            ' The event's address is where this chunk starts, because current_address advances
            ' only after the event.
            Dim progress As Single = (100 * _memory.current_count) / _memory.required_count
            ' The event receives the whole rxBuffer, not only its first cantidad bytes.
            RaiseEvent mem_read_response(PROTOCOLO_USB_BINARIO_ERROR_CODES.OK, progress, rxBuffer, _memory.current_address, cmd_read)
            _memory.current_address += cantidad
            result = processNewData_results.DO_NOT_CLEAR_NEXT_PROCESSOR
        Else
            ' Clamped so that current_count never exceeds the request and the final progress is
            ' exactly 100.
            _memory.current_count = _memory.required_count
            RaiseEvent mem_read_response(PROTOCOLO_USB_BINARIO_ERROR_CODES.OK, 100, rxBuffer, _memory.current_address, Nothing)
            _memory.current_address += cantidad
            result = processNewData_results.OK
        End If

        Return result
    End Function


    Public Overridable Function query_memory_ready_we(ByVal mem_id As Byte) As Byte()

        ' PRIMER BYTE DEL PAQUETE, SE UTILIZA PARA COORELACIONAR 
        ' LA RESPUESTA, EL PROTOCOLO DEVUELVE EN EL MISMO PAQUETE Y EN LA MISMA POSICION
        ' COMO SE ENVIO. 
        Return New List(Of Byte) From {msg_number, _
                                                    PROTOCOLO_USB_BINARIO_MSG_TYPES.QUERY, _
                                                    PROTOCOLO_USB_BINARIO_CMDS.MEM, _
                                                    PROTOCOLO_USB_BINARIO_CMDS_MEM.MEM_READY_WE, _
                                                    mem_id}.ToArray()

    End Function

    Public Overridable Function set_memory_erase(ByVal mem_id As Byte) As Byte()

        ' PRIMER BYTE DEL PAQUETE, SE UTILIZA PARA COORELACIONAR 
        ' LA RESPUESTA, EL PROTOCOLO DEVUELVE EN EL MISMO PAQUETE Y EN LA MISMA POSICION
        ' COMO SE ENVIO. 
        Return New List(Of Byte) From {msg_number, _
                                                    PROTOCOLO_USB_BINARIO_MSG_TYPES._SET, _
                                                    PROTOCOLO_USB_BINARIO_CMDS.MEM, _
                                                    PROTOCOLO_USB_BINARIO_CMDS_MEM.MEM_ERASE, _
                                                    mem_id}.ToArray()

    End Function

    Public Overridable Function get_var(ByVal id As Byte) As Byte()

        ' PRIMER BYTE DEL PAQUETE, SE UTILIZA PARA COORELACIONAR 
        ' LA RESPUESTA, EL PROTOCOLO DEVUELVE EN EL MISMO PAQUETE Y EN LA MISMA POSICION
        ' COMO SE ENVIO. 
        Return New List(Of Byte) From {msg_number, _
                                                    PROTOCOLO_USB_BINARIO_MSG_TYPES.QUERY, _
                                                    PROTOCOLO_USB_BINARIO_CMDS.VAR, _
                                                    id}.ToArray()

    End Function

    ''' <summary>
    ''' data follows the zero byte unchanged and with no length prefix, so the packet is 5 plus
    ''' data.Length bytes long.
    ''' </summary>
    Public Overridable Function set_var(ByVal id As Byte, data As Byte()) As Byte()

        ' PRIMER BYTE DEL PAQUETE, SE UTILIZA PARA COORELACIONAR 
        ' LA RESPUESTA, EL PROTOCOLO DEVUELVE EN EL MISMO PAQUETE Y EN LA MISMA POSICION
        ' COMO SE ENVIO. 
        Dim paq As New List(Of Byte) From {msg_number, _
                                           PROTOCOLO_USB_BINARIO_MSG_TYPES._SET, _
                                           PROTOCOLO_USB_BINARIO_CMDS.VAR, _
                                           id, _
                                           0}   ' posicion 4 es de escritura
        paq.AddRange(data)
        Return paq.ToArray


    End Function
    ''' <summary>
    ''' The device's CMD_DATA reply updates _cmd_data_mode from byte 5 and raises
    ''' cmd_data_mode_updated.
    ''' </summary>
    Public Overridable Function set_cmd_data_mode_command() As Byte()

        ' PRIMER BYTE DEL PAQUETE, SE UTILIZA PARA COORELACIONAR 
        ' LA RESPUESTA, EL PROTOCOLO DEVUELVE EN EL MISMO PAQUETE Y EN LA MISMA POSICION
        ' COMO SE ENVIO. 
        Return New List(Of Byte) From {msg_number, _
                                               PROTOCOLO_USB_BINARIO_MSG_TYPES._SET, _
                                               PROTOCOLO_USB_BINARIO_CMDS.SYSTEM, _
                                               PROTOCOLO_USB_BINARIO_CMDS_SYSTEM.CMD_DATA, _
                                               PROTOCOLO_USB_BINARIO_CMD_DATA_MODES.COMMAND}.ToArray()

    End Function

    Public Overridable Function set_cmd_data_mode_data() As Byte()

        ' PRIMER BYTE DEL PAQUETE, SE UTILIZA PARA COORELACIONAR 
        ' LA RESPUESTA, EL PROTOCOLO DEVUELVE EN EL MISMO PAQUETE Y EN LA MISMA POSICION
        ' COMO SE ENVIO. 
        Return New List(Of Byte) From {msg_number, _
                                                   PROTOCOLO_USB_BINARIO_MSG_TYPES._SET, _
                                                   PROTOCOLO_USB_BINARIO_CMDS.SYSTEM, _
                                                   PROTOCOLO_USB_BINARIO_CMDS_SYSTEM.CMD_DATA, _
                                                   PROTOCOLO_USB_BINARIO_CMD_DATA_MODES.DATA}.ToArray()

    End Function


    ''' <summary>
    ''' The reply comes back through erase_result, with the object id from byte 4 and the result
    ''' from byte 5.
    ''' </summary>
    Public Overridable Function set_boot_erase_app() As Byte()

        ' PRIMER BYTE DEL PAQUETE, SE UTILIZA PARA COORELACIONAR 
        ' LA RESPUESTA, EL PROTOCOLO DEVUELVE EN EL MISMO PAQUETE Y EN LA MISMA POSICION
        ' COMO SE ENVIO. 
        Return New List(Of Byte) From {msg_number, _
                                               PROTOCOLO_USB_BINARIO_MSG_TYPES._SET, _
                                               PROTOCOLO_USB_BINARIO_CMDS.BOOT, _
                                               PROTOCOLO_USB_BINARIO_CMDS_BOOT._ERASE, _
                                               PROTOCOLO_USB_BINARIO_CMDS_BOOT_OBJECTS.APP}.ToArray()

    End Function


    ''' <summary>
    ''' Call this first with init True and the image. Later calls with init False reuse the image
    ''' kept in the Static local and continue from _sent_bytes. A call with init False before any
    ''' init call finds app still Nothing.
    ''' </summary>
    Public Overridable Function set_boot_download_app(ByRef object_data() As Byte, Optional init As Boolean = True) As Byte()

        Static app() As Byte = Nothing
        If init Then
            _sec_number = 0
            _sent_bytes = 0
            app = object_data
            ' The image length is stored as UInt32; an empty image gives a total of 0.
            _total_bytes = app.Length
        End If

        Dim paq As New List(Of Byte)
        paq.Add(msg_number)
        paq.Add(PROTOCOLO_USB_BINARIO_MSG_TYPES._SET)
        paq.Add(PROTOCOLO_USB_BINARIO_CMDS.BOOT)
        paq.Add(PROTOCOLO_USB_BINARIO_CMDS_BOOT.DOWNLOAD)
        paq.Add(PROTOCOLO_USB_BINARIO_CMDS_BOOT_OBJECTS.APP)
        paq.AddRange(BitConverter.GetBytes(_sec_number))

        ' total bytes se agrega solo para el primer mensaje
        If _sec_number = 0 Then
            ' The header packet carries sequence 0 followed by the 4-byte total and no data.
            paq.AddRange(BitConverter.GetBytes(_total_bytes))
        Else
            Dim data As IEnumerable(Of Byte) = app.Skip(_sent_bytes).Take(DOWNLOAD_OBJECT_MAX_PACKET_SIZE)
            Dim pack_32 As Byte() = data.ToArray
            _sent_bytes += pack_32.Count()
            ' The slice length is written as a 4-byte Integer before the data; the last slice can
            ' be shorter than 32 bytes.
            paq.AddRange(BitConverter.GetBytes(pack_32.Count()))
            paq.AddRange(pack_32)
        End If
        Return paq.ToArray

    End Function

End Class
