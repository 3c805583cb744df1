' Turns a port state into display text and status-label colors. state looks up text through
' port.strings, using the enum member's name, such as "_OPENED", as the key. The show methods set
' a label's text from it and then apply the colors, so one call sets both.
Imports System.Drawing

Public Class portState

    Public Shared Function state(portState As PORT_STATES) As String
        Return port.strings.GetString(portState.ToString)
    End Function

    ''' <summary>
    ''' sets proper colors in a tooltip status label for each port state
    ''' </summary>
    ''' <param name="label"></param>
    ''' <param name="portState"></param>
    ''' <remarks></remarks>
    Public Shared Sub setPortStateColors_inLabel(ByRef label As Windows.Forms.ToolStripStatusLabel, portState As PORT_STATES)
        With label
            ' Red covers unknown, disposed and every closing or closed state. Lime is only for
            ' _OPENED and orange only for _WAITING_USB_CONNECTION. _OPEN, _OPENING and
            ' _OPENING_ERROR fall through to yellow with black text.
            Select Case portState
                Case PORT_STATES._UNKNOWN, PORT_STATES._DISPOSED, PORT_STATES._CLOSE, PORT_STATES._CLOSING, PORT_STATES._CLOSED, PORT_STATES._CLOSING_ERROR
                    .BackColor = Color.Red
                    .ForeColor = Color.White
                Case PORT_STATES._OPENED
                    .BackColor = Color.Lime
                    .ForeColor = Color.White
                Case PORT_STATES._WAITING_USB_CONNECTION
                    .BackColor = Color.Orange
                    .ForeColor = Color.White
                Case Else
                    .BackColor = Color.Yellow
                    .ForeColor = Color.Black
            End Select
        End With

    End Sub

    Public Shared Function getPortState_NameAndState(portName As String, portState As PORT_STATES)
        Return portName & ": " & state(portState)

    End Function

    Public Shared Sub showPortState_inLabel(ByRef label As Windows.Forms.ToolStripStatusLabel, portState As PORT_STATES)
        label.Text = state(portState)
        setPortStateColors_inLabel(label, portState)

    End Sub
    Public Shared Sub showPortNameAndState_inLabel(ByRef label As Windows.Forms.ToolStripStatusLabel, portName As String, portState As PORT_STATES)
        label.Text = portName & ": " & state(portState)
        setPortStateColors_inLabel(label, portState)

    End Sub


    Public Enum PORT_STATES As Byte
        ''' <summary>
        ''' _UNKNOWN is zero, the enum's default, and serialPort's _state getter takes it as the cue
        ''' to read the state from the real port.
        ''' </summary>
        _UNKNOWN = 0
        _DISPOSED
        _CLOSE
        _CLOSING
        _CLOSED
        _CLOSING_ERROR
        _OPEN
        _OPENING
        _OPENED
        _OPENING_ERROR
        _WAITING_USB_CONNECTION
    End Enum
End Class
