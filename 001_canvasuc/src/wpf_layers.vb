' Paints layered drawings on a Canvas by managing its own visual children: each layer is a
' DrawingVisual filled by a callback, and UI elements sit alongside the layers. Both kinds are
' registered in one dictionary keyed by zOrder, which WPF reads through VisualChildrenCount and
' GetVisualChild.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class wpf_layers
    Inherits System.Windows.Controls.Canvas

    Protected Friend ReadOnly m_children_uicontrols As UIElementCollection
    ''' <summary>
    ''' Keyed by zOrder, and Dictionary.Add throws if two layers or elements share a key.
    ''' </summary>
    Protected Friend ReadOnly m_children_visuals As New Dictionary(Of Integer, Object)
    ''' <summary>
    ''' Holds layers in insertion order, and Draw(layerIndex) indexes this list rather than using
    ''' zOrder.
    ''' </summary>
    Protected Friend ReadOnly m_layers As New List(Of wpf_layer_info)

    Public Sub New()
        m_children_uicontrols = New UIElementCollection(Me, Me)
    End Sub

    Public Sub ClearChildren()
        Me.m_children_uicontrols.Clear()
        ' Detaches each layer's visual from the visual tree before the lists are emptied.
        For Each l In m_layers
            RemoveVisualChild(l.Visual)
        Next
        m_children_visuals.Clear()
        m_layers.Clear()
    End Sub

    Public Sub AddLayer(drawingCallbackPriority As Integer, draw As Action(Of Visual, DrawingContext, wpf_layer_info), Optional notifyOnChange As wpf_layer_info.ChangeType = wpf_layer_info.ChangeType.Redraw, Optional zOrder As Integer = -1)
        Dim visual As New DrawingVisual
        ' The default key is the current child count, so with two children registered the new
        ' layer gets key 2.
        If (zOrder < 0) Then zOrder = m_children_visuals.Count

        Dim layer As New wpf_layer_info(zOrder, drawingCallbackPriority, draw, visual, notifyOnChange)
        layer.ActualWidth_Set = Me.ActualWidth
        layer.ActualHeight_Set = Me.ActualHeight

        m_layers.Add(layer)
        m_children_visuals.Add(zOrder, layer.Visual)
        AddVisualChild(layer.Visual)
    End Sub

    Public Sub AddObject_UI(ByRef o As Object, Optional zOrder As Integer = -1)
        If (zOrder < 0) Then zOrder = m_children_visuals.Count
        System.Windows.Controls.Canvas.SetTop(o, 0)
        System.Windows.Controls.Canvas.SetLeft(o, 0)
        m_children_uicontrols.Add(o)
        m_children_visuals.Add(zOrder, o)
    End Sub

    Public Sub Draw(change As wpf_layer_info.ChangeType)
        ' A change that includes Redraw repaints every layer. Otherwise only layers whose flags
        ' overlap the change are repainted: for example, Resize repaints a Redraw|Resize layer but
        ' skips a Redraw-only one. Lower priority values paint first.
        For Each l In From ll In m_layers Where ((change And wpf_layer_info.ChangeType.Redraw) <> 0 OrElse (ll.NotifyOnChange And change) <> 0) Order By ll.drawingCallbackPriority Select ll

            ' RenderOpen replaces the visual's previous content, and Close commits whatever the
            ' callback drew.
            Dim dc = l.Visual.RenderOpen()
            l.Draw.Invoke(l.Visual, dc, l)
            dc.Close()

        Next
    End Sub

    Public Sub Draw(layerIndex As Integer)
        If (m_layers.Count > layerIndex) Then
            Dim l = m_layers(layerIndex)
            Dim dc = l.Visual.RenderOpen()
            l.Draw.Invoke(l.Visual, dc, l)
            dc.Close()
        End If
    End Sub

    Protected Overrides Function MeasureOverride(constraint As System.Windows.Size) As System.Windows.Size
        Dim s As New Size
        For Each child In Me.m_children_uicontrols
            If (TypeOf child Is UIElement) Then
                child.Measure(constraint)
                ' The result is the desired size of the last element measured, not a union of all
                ' of them.
                s = If(child.DesiredSize, New Size)
            End If
        Next
        Return s
    End Function

    Protected Overrides Function ArrangeOverride(arrangeSize As System.Windows.Size) As System.Windows.Size

        For Each child As UIElement In Me.m_children_uicontrols
            If (TypeOf child Is UIElement) Then
                Dim left As Double = System.Windows.Controls.Canvas.GetLeft(child)
                Dim top As Double = System.Windows.Controls.Canvas.GetTop(child)
                ' Places the child at its Canvas offsets, which AddObject_UI sets to 0,0, and
                ' gives it its desired size.
                child.Arrange(New Rect(New Point(left, top), child.DesiredSize))
                Panel.SetZIndex(child, 0)
            End If
        Next
        Return arrangeSize
    End Function


    Protected Overrides ReadOnly Property VisualChildrenCount As Integer
        Get
            Return Me.m_children_visuals.Count
        End Get
    End Property

    Protected Overrides Function GetVisualChild(index As Integer) As Visual
        If (index < 0 OrElse index >= Me.m_children_visuals.Count) Then Throw New ArgumentOutOfRangeException("index")
        ' The index is used as a zOrder key, so WPF's child order follows the zOrder values.
        Return Me.m_children_visuals(index)
    End Function

End Class
