' Describes one drawing layer: its DrawingVisual, the callback that paints it, its ordering values
' and the change kinds that trigger a repaint. Width and height are public to read but settable
' only by the assembly or subclasses, so the host panel can stamp them in when it creates the
' layer.
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Public Class wpf_layer_info
    ''' <summary>
    ''' The values are powers of two, so they can be combined with Or and tested with And.
    ''' </summary>
    <Flags()>
    Public Enum ChangeType
        Redraw = 1
        Resize = 2
        Scroll = 4
    End Enum
    <Flags()>
    Public Enum UpdateSpecificLayer
        Background = 1
        Signals = 2
    End Enum
    Public Property NotifyOnChange As ChangeType

    Public Property zOrder As Integer
    Public Property drawingCallbackPriority As Integer

    Public Property Visual As DrawingVisual
    ''' <summary>
    ''' Called with the visual, an open DrawingContext and this layer, so the callback can read
    ''' ActualWidth and ActualHeight while painting.
    ''' </summary>
    Public Property Draw As Action(Of Visual, DrawingContext, wpf_layer_info)

    Public ReadOnly Property ActualWidth As Double
        Get
            Return _ActualWidth
        End Get
    End Property
    Protected Friend WriteOnly Property ActualWidth_Set As Double
        Set(value As Double)
            _ActualWidth = value
        End Set
    End Property
    Private _ActualWidth As Double = 0
    Public ReadOnly Property ActualHeight As Double
        Get
            Return _ActualHeight
        End Get
    End Property
    Protected Friend WriteOnly Property ActualHeight_Set As Double
        Set(value As Double)
            _ActualHeight = value
        End Set
    End Property
    Private _ActualHeight As Double = 0


    Public Sub New(_zOrder As Integer, _drawingCallbackPriority As Integer, _draw As Action(Of Visual, DrawingContext, wpf_layer_info), _visual As DrawingVisual, _notifyOnChange As wpf_layer_info.ChangeType)
        Me.NotifyOnChange = _notifyOnChange
        Me.drawingCallbackPriority = _drawingCallbackPriority
        Me.zOrder = _zOrder
        Me.Visual = _visual
        Me.Draw = _draw
    End Sub

End Class
