''' <summary>
''' Polls a four-channel load-cell device and keeps the latest reading of each channel.
''' sendDataRequest sends a request frame built by the binario7bits protocol object. Each received
''' packet goes to procesaPaqueteRecibido, which hands it to that protocol object along with
''' procesaVariables as the callback that stores values. procesaVariables decodes one unsigned
''' 16-bit value for each address from 0 to 3, scales it by 1/100 and exposes it through celda1 to
''' celda4. On a serial port, configurePort sets 9600 baud.
''' </summary>
Public Class Pb401LoadCell
    Inherits dispositivo

    Private Const _LETRA_MODELO As String = "B"
    Private Const _NUMERO_MODELO As String = "0"

    Private _celda1 As Single = 0
    Private _celda2 As Single = 0
    Private _celda3 As Single = 0
    Private _celda4 As Single = 0

    Sub New(ByRef uiThreadParent As System.Windows.Window)
        MyBase.New(uiThreadParent)
        Me._protocolo = New binario7bits(_LETRA_MODELO, _NUMERO_MODELO)
        Me.tickTime = 0
    End Sub

    Public Sub sendDataRequest()
        Me.transmit(DirectCast(Me._protocolo, binario7bits).sendDataRequest(Nothing).ToArray, 250)
    End Sub

    Public Function procesaVariables(ByRef data As Byte(), ByRef index As UShort, ByRef address As Byte) As Boolean
        Dim data16 As UShort
        ' Every call marks the device connected, including one with an unknown address that then
        ' returns False.
        Me._estado = ESTADOS._CONNECTED
        Select Case address
            Case 0
                data16 = binario7bits.extraeUSHORT(data, index)
                ' The / operator divides in floating point, so a raw 12345 is stored as 123.45
                ' rather than 123.
                Me._celda1 = data16 / 100
            Case 1
                data16 = binario7bits.extraeUSHORT(data, index)
                Me._celda2 = data16 / 100
            Case 2
                data16 = binario7bits.extraeUSHORT(data, index)
                Me._celda3 = data16 / 100
            Case 3
                data16 = binario7bits.extraeUSHORT(data, index)
                Me._celda4 = data16 / 100
            Case Else
                Return False
        End Select
        ' address is ByRef, so the caller sees the next address only after a known one was stored;
        ' an unknown address leaves it unchanged.
        address += 1
        Return True
    End Function

    Public Overrides Function procesaPaqueteRecibido(ByRef data As Byte()) As Boolean
        Return DirectCast(Me.protocolo, binario7bits).procesaPaqueteRecibido(data, AddressOf Me.procesaVariables)
    End Function

    Public Overrides Sub configurePort()
        If TypeOf Me.port Is serialPort Then
            With DirectCast(Me.port, serialPort)
                .baudrate = serialPort.SERIALPORT_BAUDRATES._9600
            End With
        End If
    End Sub

    Public Overrides ReadOnly Property device_name As String
        Get
            Return "PB-401"
        End Get
    End Property

    Public ReadOnly Property celda1 As Single
        Get
            Return Me._celda1
        End Get
    End Property
    Public ReadOnly Property celda2 As Single
        Get
            Return Me._celda2
        End Get
    End Property
    Public ReadOnly Property celda3 As Single
        Get
            Return Me._celda3
        End Get
    End Property
    Public ReadOnly Property celda4 As Single
        Get
            Return Me._celda4
        End Get
    End Property

End Class
