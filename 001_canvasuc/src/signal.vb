' Bundles a circular buffer of WPF points with two rectangles, escala and draw_area.
Imports System.Windows

Public Class signal
    Public points As circularBuffer.circularBuffer(Of Windows.Point)
    Public escala As Rect
    Public draw_area As Rect
End Class
