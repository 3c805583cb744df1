Imports System.Text

Public MustInherit Class port
    ''' <summary>
    ''' One localizer is shared by all ports, loaded from the assembly that contains serialPort.
    ''' </summary>
    Public Shared strings As New localizer("Comunicaciones.port_strings", System.Reflection.Assembly.GetAssembly(GetType(serialPort)))
    Public Sub New()
    End Sub

    Protected Friend bytesRecibidos() As Byte
    Protected Friend cantidadBytesRecibidos As Integer

    Public uiThreadParent As System.Windows.Window = Nothing

    Public Event portStateChanged(newState As portState.PORT_STATES)
    Public Event newDataArrived(ByVal bytesRecibidos() As Byte, ByVal cantidad As Integer)
    Public Event readDataLost()

    Protected Friend __state As portState.PORT_STATES = portState.PORT_STATES._UNKNOWN
    ''' <summary>
    ''' Setting the same state again raises nothing. Overriding classes can react to every state
    ''' change here.
    ''' </summary>
    Protected Friend Overridable Property _state As portState.PORT_STATES
        Get
            Return __state
        End Get
        Set(value As portState.PORT_STATES)
            If __state = value Then Return

            __state = value
            raise_portStateChanged()
        End Set
    End Property
    Public ReadOnly Property state As portState.PORT_STATES
        Get
            Return __state
        End Get
    End Property
    Public ReadOnly Property state_string As String
        Get
            Return portState.state(__state)
        End Get
    End Property


    Public MustOverride Function transmit(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Boolean

    Public Function transmit(ByVal buffer As Byte()) As Boolean
        Return transmit(buffer, 0, buffer.Count)
    End Function
    ''' <summary>
    ''' Only changes the state and raises portStateChanged; nothing is opened at this level.
    ''' </summary>
    Public Sub open()
        _state = portState.PORT_STATES._OPEN
    End Sub
    ''' <summary>
    ''' Only changes the state and raises portStateChanged; nothing is closed at this level.
    ''' </summary>
    Public Sub close()
        _state = portState.PORT_STATES._CLOSE
    End Sub
    Public Overrides Function ToString() As String
        Return strings.GetString("port")
    End Function
    ''' <summary>
    ''' Regresa la referencia al primer puerto que encuentre entre los puestos entregados en el List, que coincide con portName.
    ''' Si no se encuentra el puerto regresa nulo.
    ''' </summary>
    ''' <param name="ports"></param>
    ''' <param name="portName"></param>
    ''' <returns></returns>
    Public Shared Function getPortFromList(ByRef ports As List(Of port), portName As String) As port
        Return getPortFromArray(ports.ToArray, portName)
    End Function
    ''' <summary>
    ''' Regresa la referencia al primer puerto que encuentre entre los puestos entregados en el Array, que coincide con portName.
    ''' Si no se encuentra el puerto regresa nulo.
    ''' </summary>
    ''' <param name="ports"></param>
    ''' <param name="portName"></param>
    ''' <returns></returns>
    Public Shared Function getPortFromArray(ByRef ports() As port, portName As String) As port
        Dim lista() As port = Nothing
        ' The comparison ignores case and uses each port's ToString. Ports that don't override
        ' ToString all match the localized "port" text, and the first match wins.
        lista = (From x As port In ports Where x.ToString.ToUpper = portName.ToUpper).ToArray
        If lista.Count = 0 Then Return Nothing
        Return lista(0)
    End Function


#Region " EVENTS "
    Protected Friend Sub raise_portStateChanged()
        If Not uiThreadParent Is Nothing Then
            ' A Static local in an instance method, so one delegate is created per port and
            ' reused.
            Static ui_portStateChangedEvent As Action = AddressOf raise_portStateChangedEvent
            ' Off the UI thread the event is marshalled synchronously with Dispatcher.Invoke. Any
            ' exception there is swallowed, and the event is not raised on the calling thread.
            ' Without uiThreadParent, handlers run on the caller's thread.
            If Not uiThreadParent.Dispatcher.CheckAccess Then
                Try
                    uiThreadParent.Dispatcher.Invoke(ui_portStateChangedEvent)
                Catch ex As Exception
                End Try
                Return
            End If
        End If
        RaiseEvent portStateChanged(__state)
    End Sub
    Protected Friend Sub raise_portStateChangedEvent()
        ' Reads __state when the invoked call runs, which may differ from the state that triggered
        ' it.
        RaiseEvent portStateChanged(__state)
    End Sub
    Protected Friend Sub raise_newDataArrived()
        ' Unlike state changes, this is raised on the caller's thread with no UI marshalling.
        RaiseEvent newDataArrived(bytesRecibidos, cantidadBytesRecibidos)
    End Sub

#End Region
End Class
