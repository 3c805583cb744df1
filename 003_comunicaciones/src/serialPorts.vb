''' <summary>
''' Holds one shared list of serial ports, built from the machine's port names when the type is
''' first used. Each instance tracks its own selection by name. Reading the selection looks the name
''' up without regard to case and falls back to the first port.
''' </summary>
Public Class serialPorts

    Public Sub New()
    End Sub

    'constante que da acceso a los puertos
#Region "propiedades generacles"

    Shared _ports() As serialPort = getSerialPorts()

    Public Event portsChanged()
    Public Event selectedPortChanged()

    Public Property ports As serialPort()
        Get

            Return _ports
        End Get
        Set(value As serialPort())
            ' The array is Shared, so setting it through one instance changes it for all, but only
            ' that instance raises portsChanged.
            _ports = value
            RaiseEvent portsChanged()
        End Set
    End Property


    Private _selectedPortName As String = ""
    Public Property selectedPort As serialPort
        Get
            If _ports.Count > 0 Then
                Dim selectedPorts() As serialPort = (From x In _ports
                                                Where x.basePort.PortName.ToUpper = _selectedPortName.ToUpper).ToArray

                If selectedPorts.Count > 0 Then
                    Return selectedPorts(0)
                Else
                    ' If the stored name matches no port, the first port's name replaces it and is
                    ' announced, so reading selectedPort can raise selectedPortChanged.
                    setSelectedPortName(_ports(0).basePort.PortName)
                    RaiseEvent selectedPortChanged()
                    Return _ports(0)
                End If
            End If
            Return Nothing
        End Get
        Set(value As serialPort)
            If value Is Nothing Then
            Else
                ' This comparison is case-sensitive, unlike the getter's lookup, so a change only
                ' in letter case counts as a new selection.
                If value.basePort.PortName = Me._selectedPortName Then
                Else
                    setSelectedPortName(value.basePort.PortName)
                    RaiseEvent selectedPortChanged()
                End If
            End If
        End Set
    End Property

    Public Property selectedPortName As String
        Get
            Return _selectedPortName
        End Get
        Set(value As String)
            If value Is Nothing Then
            Else
                ' Unlike selectedPort, this raises selectedPortChanged even when the name is
                ' unchanged.
                setSelectedPortName(value)
                RaiseEvent selectedPortChanged()
            End If
        End Set
    End Property
    Private Sub setSelectedPortName(name As String)
        Me._selectedPortName = name
    End Sub

#End Region

#Region "funciones Shared"

    Shared Function getSerialPorts() As serialPort()
        Dim result As New List(Of serialPort)
        For Each portName In serialPort.getSerialPorts_names()
            result.Add(New serialPort(portName))
        Next
        Return result.ToArray
    End Function


    Public Shared Sub refreshPorts()
        ' Replaces the shared list with new serialPort objects and raises no portsChanged event.
        _ports = getSerialPorts()
    End Sub


#End Region

End Class
