' Hosts a WPF drawing surface whose layers live in m_layers; most layer and draw calls are passed
' straight through to it. On Loaded, createLayers subscribers add their layers and then a full
' Redraw runs; on resize, every layer gets the control's new size before a Resize pass. create
' reads the screen DPI into paired dpi/dpmm backing fields, and until it runs they stay at 96 dpi.
' The rest is helpers: GDI+ unit conversion among Display, Document (300 per inch) and Millimeter,
' grid painting into a WriteableBitmap or a DrawingContext, and turning sample buffers into scaled
' curves drawn as polylines or dots.
Imports System.Drawing.Imaging
Imports circularBuffer
Imports System.Drawing

Partial Public Class canvas
Public Sub New()
InitializeComponent()
End Sub
''' <summary>
''' Shadows hides any base member named create. Until this runs, dpiX and dpiY keep their 96
''' defaults, which the instance draw_grid_mm then uses.
''' </summary>
Public Shadows Sub create()
    get_dpi()
End Sub
Public Sub ClearChildren()
    ' Removes whatever m_layers holds; nothing here redraws afterwards.
    m_layers.ClearChildren()
End Sub
Public Sub AddLayer(ByVal drawingCallbackPriority As Integer, ByVal draw As Action(Of System.Windows.Media.Visual, System.Windows.Media.DrawingContext, wpf_layer_info), Optional ByVal notifyOnChange As wpf_layer_info.ChangeType = wpf_layer_info.ChangeType.Redraw, Optional ByVal zOrder As Integer = -1)
    ' Forwards unchanged, so the defaults (redraw on change, zOrder -1) are whatever m_layers
    ' gives them meaning.
    m_layers.AddLayer(drawingCallbackPriority, draw, notifyOnChange, zOrder)
End Sub
Public Sub AddObject_UI(ByRef o As Object, Optional ByVal zOrder As Integer = -1)
    m_layers.AddObject_UI(o, zOrder)
End Sub
'convert between gdi units
Public Function convertGraphicsUnit(ByVal fromUnit As GraphicsUnit, ByVal toUnit As GraphicsUnit, ByVal dpi As Single, ByVal value As Single) As Single
    ' Equal units return the input at once, including units the helpers below would reject.
    If fromUnit = toUnit Then Return value
    Dim r As Single = value
    ' Only Document, Millimeter and Display targets are handled; any other toUnit leaves r as the
    ' input. A source unit outside those three makes the chosen helper throw. Example at 96 dpi:
    ' 96 Display to Document gives 96 * (300 / 96) = 300.
    Select Case toUnit
        Case GraphicsUnit.Document
            'to document units
            r = toDocument(fromUnit, dpi, value)
        Case GraphicsUnit.Millimeter
            r = toMm(fromUnit, dpi, value)
        Case GraphicsUnit.Display
            r = toDisplay(fromUnit, dpi, value)
    End Select
    Return r
End Function
' Convert from document units to page units
Function fromDocument(ByVal toUnit As GraphicsUnit, ByVal dpi As Single, ByVal value As Single) As Single
    ' A Document unit is 1/300 inch, so 300 becomes 300 * 25.4 / 300 = 25.4 mm, and at 96 dpi it
    ' becomes 300 / (300 / 96) = 96 display units.
    Select Case toUnit
        Case GraphicsUnit.Document
            Return value
        Case GraphicsUnit.Millimeter
            Return CSng(value * 25.4 / 300.0)
        Case GraphicsUnit.Display
            Return value / (300 / dpi)
        Case Else    ' Never happens
            Throw New Exception("invalid toUnit")
    End Select
End Function

' Convert from display page units to document units
Public Function toDocument(ByVal fromUnit As GraphicsUnit, ByVal dpi As Single, ByVal value As Single) As Single
    ' 11.811023622047244 equals 300 / 25.4, the Document units per millimetre, so 10 mm gives
    ' about 118.11.
    Select Case fromUnit
        Case GraphicsUnit.Display : Return value * (300 / dpi)
        Case GraphicsUnit.Millimeter : Return CSng(value * 11.811023622047244)
        Case GraphicsUnit.Document : Return value
        Case Else    ' Never happens
            Throw New Exception("invalid fromUnit")
    End Select
End Function

' Convert page units to display units
Public Function toDisplay(ByVal fromPageUnit As GraphicsUnit, ByVal dpi As Single, ByVal value As Single) As Single
    ' Scales by dpi over the source's units per inch: at 96 dpi, 25.4 mm gives 96 and 300 Document
    ' units give 96.
    Select Case fromPageUnit
        Case GraphicsUnit.Document : Return value * (dpi / 300)
        Case GraphicsUnit.Millimeter : Return CSng(value * (dpi / 25.4))
        Case GraphicsUnit.Display : Return value
        Case Else    ' Never happens
            Throw New Exception("invalid fromPageUnit")
    End Select
End Function

' Convert page units to millimeters
Public Function toMm(ByVal fromPageUnit As GraphicsUnit, ByVal dpi As Single, ByVal value As Single) As Single
    Select Case fromPageUnit
        Case GraphicsUnit.Document : Return CSng(value / 11.811023622047244)
        Case GraphicsUnit.Display : Return CSng(value * (25.4 / dpi))
        Case GraphicsUnit.Millimeter : Return value
        Case Else    ' Never happens
            Throw New Exception("invalid fromPageUnit")
    End Select
End Function
''' <summary>
''' Same factor as the Document case of toMm, with no unit dispatch and no dpi needed.
''' </summary>
Public Function document2Mm(ByVal doc As Single) As Single
    Return CSng(doc / 11.811023622047244)
End Function
Public Function mm2Document(ByVal mm As Single) As Single
    Return CSng(mm * 11.811023622047244)
End Function
''' <summary>
''' Paints straight into the bitmap's back buffer through a GDI+ Bitmap over the same memory. The
''' buffer is read as 32-bit premultiplied ARGB, so wb should use that layout. Layer order is
''' background, subgrid, main grid, then optional border, so later strokes cover earlier ones where
''' they meet.
''' </summary>
Public Shared Sub gdi_draw_grid_mm(ByVal wb As System.Windows.Media.Imaging.WriteableBitmap, ByVal gridHorizontal_mm As Single, ByVal gridVertical_mm As Single, ByVal subgridHorizontal_cnt As Single, ByVal subgridVertical_cnt As Single, ByVal backBrush As Brush, ByVal gridPen As Pen, ByVal subGridPen As Pen, ByVal borderPen As Pen)
    Dim width As Double = wb.PixelWidth
    Dim height As Double = wb.PixelHeight
    Dim dpiX As Double = wb.DpiX
    Dim dpiY As Double = wb.DpiY

    ' Lock is required before touching BackBuffer; the dirty rect and Unlock at the end hand the
    ' changed pixels back to WPF.
    wb.Lock()
    ' Built over wb.BackBuffer with wb's stride, this Bitmap writes into the WriteableBitmap's
    ' memory rather than its own.
    Dim bmp As Bitmap = New Bitmap(wb.PixelWidth, wb.PixelHeight, wb.BackBufferStride, PixelFormat.Format32bppPArgb, wb.BackBuffer)
    Dim g As Graphics = Graphics.FromImage(bmp)

    'draw grid  
    Dim targetRectangle As New RectangleF(0, 0, CSng(width), CSng(height))
    g.FillRectangle(backBrush, targetRectangle)

    Dim gridHorizontal As Single
    Dim gridVertical As Single
    ' Pixels to millimetres: 378 px at 96 dpi is 378 / (96 / 25.4), about 100 mm.
    Dim heightmm As Single = CSng(height / (dpiY / 25.4))
    Dim widthmm As Single = CSng(width / (dpiX / 25.4))

    ' A non-positive spacing falls back to 1 mm; only the horizontal case asserts in DEBUG builds,
    ' and the vertical one is silent.
    If (gridHorizontal_mm <= 0) Then
        'invalid grid specified, fall back to something sane:
#If DEBUG Then
        Debug.Assert(False)
#End If
        gridHorizontal_mm = 1
    End If

    If gridVertical_mm <= 0 Then
        gridVertical_mm = 1
    End If

    ' These are interval counts, not spacings: 100 mm of height with 10 mm spacing gives 10
    ' intervals.
    gridHorizontal = heightmm / gridHorizontal_mm
    gridVertical = widthmm / gridVertical_mm

    'subgrids
    Dim sg As Single

    'horizontal subgrid
    sg = subgridHorizontal_cnt * gridHorizontal
    ' sg is the total subgrid interval count, with the span shrunk by one grid pen width so the
    ' first and last lines sit half a pen inside the edges. Example: 378 px high, pen 1, 10
    ' intervals, 5 subdivisions gives sg 50 and a step of 377 / 50 = 7.54 from 0.5 to 377.5.
    ' Single accumulation can drop the last line.
    If sg > 0 Then
        For q As Single = targetRectangle.Top + gridPen.Width / 2 To targetRectangle.Bottom - gridPen.Width / 2 Step (targetRectangle.Height - gridPen.Width) / sg
            ' CInt rounds each coordinate to the nearest pixel, so spacing alternates by a pixel
            ' when the step is fractional.
            g.DrawLine(subGridPen, New Point(CInt(targetRectangle.Left), CInt(q)), New Point(CInt(targetRectangle.Right), CInt(q)))
        Next
    End If

    'vertical subgrid
    sg = subgridVertical_cnt * gridVertical
    If sg > 0 Then
        For q As Single = targetRectangle.Left + gridPen.Width / 2 To targetRectangle.Right - gridPen.Width / 2 Step (targetRectangle.Width - gridPen.Width) / sg
            g.DrawLine(subGridPen, New Point(CInt(q), CInt(targetRectangle.Top)), New Point(CInt(q), CInt(targetRectangle.Bottom)))
        Next
    End If

    'draw maingrid  
    If gridHorizontal > 0 Then
        ' Drawn after the subgrid so main lines cover subgrid lines at the same positions; the
        ' grid pen offset and span match the subgrid loops.
        For y As Single = targetRectangle.Top + gridPen.Width / 2 To targetRectangle.Bottom - gridPen.Width / 2 Step (targetRectangle.Height - gridPen.Width) / gridHorizontal
            g.DrawLine(gridPen, New Point(CInt(targetRectangle.Left), CInt(y)), New Point(CInt(targetRectangle.Right), CInt(y)))
        Next
    End If

    If gridVertical > 0 Then
        For i As Single = targetRectangle.Left + gridPen.Width / 2 To targetRectangle.Right - gridPen.Width / 2 Step (targetRectangle.Width - gridPen.Width) / gridVertical
            g.DrawLine(gridPen, New Point(CInt(i), CInt(targetRectangle.Top)), New Point(CInt(i), CInt(targetRectangle.Bottom)))
        Next
    End If

    ' Each edge is inset by half the border pen width so its full stroke stays inside the bitmap
    ' instead of half being clipped.
    If borderPen IsNot Nothing Then
        g.DrawLine(borderPen, New Point(CInt(targetRectangle.Left), CInt(targetRectangle.Top + borderPen.Width / 2)), New Point(CInt(targetRectangle.Right), CInt(targetRectangle.Top + borderPen.Width / 2)))
        g.DrawLine(borderPen, New Point(CInt((targetRectangle.Right - borderPen.Width / 2)), CInt(targetRectangle.Top)), New Point(CInt(targetRectangle.Right - borderPen.Width / 2), CInt(targetRectangle.Bottom)))
        g.DrawLine(borderPen, New Point(CInt(targetRectangle.Right), CInt(targetRectangle.Bottom - borderPen.Width / 2)), New Point(CInt(targetRectangle.Left), CInt(targetRectangle.Bottom - borderPen.Width / 2)))
        g.DrawLine(borderPen, New Point(CInt(targetRectangle.Left + borderPen.Width / 2), CInt(targetRectangle.Bottom)), New Point(CInt(targetRectangle.Left + borderPen.Width / 2), CInt(targetRectangle.Top)))
    End If

    ' The Graphics is released before the Bitmap that backs it. The pixel memory still belongs to
    ' wb.
    g.Dispose()
    bmp.Dispose()

    ' The whole surface is marked dirty, and this must happen while still locked for WPF to pick
    ' up the changes.
    wb.AddDirtyRect(New Windows.Int32Rect(0, 0, wb.PixelWidth, wb.PixelHeight))
    wb.Unlock()
End Sub

''' <summary>
''' Uses the same spacing rules as gdi_draw_grid_mm but records vector drawing commands. Coordinates
''' are Doubles and are not rounded, so lines can land between device pixels. Grid and subgrid share
''' penThickness and differ only in colour.
''' </summary>
Public Shared Sub draw_grid_mm(ByVal c As System.Windows.Media.DrawingContext, ByVal width As Double, height As Double, ByVal dpiX As Double, dpiY As Double, penThickness As Double, ByVal gridHorizontal_mm As Single, ByVal gridVertical_mm As Single, ByVal subgridHorizontal_cnt As Single, ByVal subgridVertical_cnt As Single, ByVal backBrush As Windows.Media.Brush, gridColor As Windows.Media.Color, subGridColor As Windows.Media.Color, ByVal borderPen As Windows.Media.Pen)
    Dim targetRectangle As New Windows.Rect(0, 0, width, height)
    c.DrawRectangle(backBrush, Nothing, targetRectangle)
    ' New pens and brushes are made on every call from the given colours and thickness.
    Dim gridPen As New Windows.Media.Pen(New Windows.Media.SolidColorBrush(gridColor), penThickness)
    Dim subGridPen As New Windows.Media.Pen(New Windows.Media.SolidColorBrush(subGridColor), penThickness)

    Dim gridHorizontal As Single
    Dim gridVertical As Single
    ' width and height are converted to millimetres with the given dpi, so callers must pass sizes
    ' and dpi in matching units.
    Dim heightmm As Single = CSng(height / (dpiY / 25.4))
    Dim widthmm As Single = CSng(width / (dpiX / 25.4))

    If (gridHorizontal_mm <= 0) Then
        'invalid grid specified, fall back to something sane:
#If DEBUG Then
        Debug.Assert(False)
#End If
        gridHorizontal_mm = 1
    End If

    If gridVertical_mm <= 0 Then
        gridVertical_mm = 1
    End If

    gridHorizontal = heightmm / gridHorizontal_mm
    gridVertical = widthmm / gridVertical_mm

    'subgrids
    Dim sg As Single

    'horizontal subgrid
    sg = subgridHorizontal_cnt * gridHorizontal
    If sg > 0 Then
        ' As in the GDI version, sg intervals span the height less one pen thickness, starting
        ' half a pen below the top.
        For q As Double = targetRectangle.Top + gridPen.Thickness / 2 To targetRectangle.Bottom - gridPen.Thickness / 2 Step (targetRectangle.Height - gridPen.Thickness) / sg
            c.DrawLine(subGridPen, New Windows.Point(targetRectangle.Left, q), New Windows.Point(targetRectangle.Right, q))
        Next
    End If

    'vertical subgrid
    sg = subgridVertical_cnt * gridVertical
    If sg > 0 Then
        For q As Double = targetRectangle.Left + gridPen.Thickness / 2 To targetRectangle.Right - gridPen.Thickness / 2 Step (targetRectangle.Width - gridPen.Thickness) / sg
            c.DrawLine(subGridPen, New Windows.Point(q, targetRectangle.Top), New Windows.Point(q, targetRectangle.Bottom))
        Next
    End If

    'draw maingrid  
    If gridHorizontal > 0 Then
        For y As Double = targetRectangle.Top + gridPen.Thickness / 2 To targetRectangle.Bottom - gridPen.Thickness / 2 Step (targetRectangle.Height - gridPen.Thickness) / gridHorizontal
            c.DrawLine(gridPen, New Windows.Point(targetRectangle.Left, y), New Windows.Point(targetRectangle.Right, y))
        Next
    End If

    If gridVertical > 0 Then
        For i As Double = targetRectangle.Left + gridPen.Thickness / 2 To targetRectangle.Right - gridPen.Thickness / 2 Step (targetRectangle.Width - gridPen.Thickness) / gridVertical
            c.DrawLine(gridPen, New Windows.Point(i, targetRectangle.Top), New Windows.Point(i, targetRectangle.Bottom))
        Next
    End If

    If borderPen IsNot Nothing Then
        ' Rect is a structure, so Inflate changes only this local copy. Shrinking by half the
        ' border thickness keeps the stroke inside the original bounds.
        targetRectangle.Inflate(-borderPen.Thickness / 2, -borderPen.Thickness / 2)
        c.DrawRectangle(Nothing, borderPen, targetRectangle)
    End If
End Sub

Public Sub draw_grid_mm(ByVal c As System.Windows.Media.DrawingContext, ByVal layer As wpf_layer_info, ByVal gridHorizontal_mm As Single, ByVal gridVertical_mm As Single, ByVal subgridHorizontal_cnt As Single, ByVal subgridVertical_cnt As Single, ByVal backBrush As Windows.Media.Brush, ByVal gridColor As Windows.Media.Color, ByVal subGridColor As Windows.Media.Color)
    ' Uses the layer's current size, the control's DPI (the 96 defaults unless create ran), a
    ' thickness of 1 and no border.
    canvas.draw_grid_mm(c, layer.ActualWidth, layer.ActualHeight, dpiX, dpiY, 1, gridHorizontal_mm, gridVertical_mm, subgridHorizontal_cnt, subgridVertical_cnt, backBrush, gridColor, subGridColor, Nothing)
End Sub
''' <summary>
''' Takes interval counts instead of millimetre spacings and applies no fallback for non-positive
''' counts. Lines start exactly at the edges with no half-pen inset, so edge lines are half clipped.
''' </summary>
Public Sub draw_grid_fixed(ByVal c As System.Windows.Media.DrawingContext, ByVal layer As wpf_layer_info, ByVal gridHorizontal_cnt As Single, ByVal gridVertical_cnt As Single, ByVal subgridHorizontal_cnt As Single, ByVal subgridVertical_cnt As Single, ByVal backBrush As Windows.Media.Brush, ByVal gridColor As Windows.Media.Color, ByVal subGridColor As Windows.Media.Color)

    Dim targetRectangle As New Windows.Rect(0, 0, layer.ActualWidth, layer.ActualHeight)
    c.DrawRectangle(backBrush, Nothing, targetRectangle)
    Dim gridPen As New Windows.Media.Pen(New Windows.Media.SolidColorBrush(gridColor), 1)
    Dim subGridPen As New Windows.Media.Pen(New Windows.Media.SolidColorBrush(subGridColor), 1)

    Dim gridHorizontal As Single
    Dim gridVertical As Single
    ' Example: height 200 with 4 intervals gives a step of 50 and lines at 0, 50, 100, 150 and 200
    ' when the Double steps add up exactly.
    gridHorizontal = gridHorizontal_cnt
    gridVertical = gridVertical_cnt

    'subgrids
    Dim sg As Single

    'horizontal subgrid
    sg = subgridHorizontal_cnt * gridHorizontal
    ' A count of zero or less on either factor, or a zero height, skips this subgrid.
    If sg > 0 And targetRectangle.Height > 0 Then
        For q As Double = targetRectangle.Top To targetRectangle.Bottom Step (targetRectangle.Height) / sg
            c.DrawLine(subGridPen, New Windows.Point(targetRectangle.Left, q), New Windows.Point(targetRectangle.Right, q))
        Next
    End If

    'vertical subgrid
    sg = subgridVertical_cnt * gridVertical
    ' A zero width would make the step zero, so the width test keeps the loop from running with no
    ' progress.
    If sg > 0 And targetRectangle.Width > 0 Then
        For q As Double = targetRectangle.Left To targetRectangle.Right Step (targetRectangle.Width) / sg
            c.DrawLine(subGridPen, New Windows.Point(q, targetRectangle.Top), New Windows.Point(q, targetRectangle.Bottom))
        Next
    End If

    'draw maingrid  
    If gridHorizontal > 0 And targetRectangle.Height > 0 Then
        ' Main lines are drawn after the subgrid, so they cover subgrid lines they coincide with.
        For y As Double = targetRectangle.Top To targetRectangle.Bottom Step (targetRectangle.Height) / gridHorizontal
            c.DrawLine(gridPen, New Windows.Point(targetRectangle.Left, y), New Windows.Point(targetRectangle.Right, y))
        Next
    End If

    If gridVertical > 0 And targetRectangle.Width > 0 Then
        For i As Double = targetRectangle.Left To targetRectangle.Right Step (targetRectangle.Width) / gridVertical
            c.DrawLine(gridPen, New Windows.Point(i, targetRectangle.Top), New Windows.Point(i, targetRectangle.Bottom))
        Next
    End If

End Sub
''' <summary>
''' Evento de usuario para crear layers.
''' Lanzado desde canvas_Loaded (despues de que el canvas ya ha sido "renderizado")
''' </summary>    
Public Event createLayers()

Private Sub m_layers_SizeChanged(ByVal sender As Object, ByVal e As Windows.SizeChangedEventArgs) Handles m_layers.SizeChanged
    ' Every layer is given the control's own ActualWidth and ActualHeight, not m_layers' size,
    ' before any drawing starts.
    For Each layer In m_layers.m_layers
        layer.ActualWidth_Set = Me.ActualWidth
        layer.ActualHeight_Set = Me.ActualHeight
    Next

    ' Runs after the sizes are stored, so layers that asked to be told of Resize draw with the new
    ' dimensions.
    Me.Draw(wpf_layer_info.ChangeType.Resize)
End Sub
''' <summary>
''' Obtiene el dpi de la pantalla y lo almacena en _dpiX y _dpiY (que actualizan dpmmX y dpmmY).
''' </summary>
Private Sub get_dpi()
    Try
        ' TransformToDevice scales device-independent units to pixels, so a scale of 1.25 gives 96
        ' * 1.25 = 120 dpi.
        Dim m As Windows.Media.Matrix = Windows.PresentationSource.FromVisual(System.Windows.Application.Current.MainWindow).CompositionTarget.TransformToDevice
        _dpiX = 96.0 * m.M11
        _dpiY = 96.0 * m.M22
    Catch ex As Exception
        ' Any failure, such as no main window or no presentation source yet, leaves the standard
        ' 96 dpi. Writing through the properties keeps dpmm in step.
        _dpiX = 96.0
        _dpiY = 96.0
    End Try
End Sub

''' <summary>
''' Multiplicador para medir dots en el eje de las x.
''' </summary>
    Dim __dpiX As Double = 96.0

''' <summary>
''' Setting dpi also sets dpmm as dpi / 25.4, keeping dpi = dpmm * 25.4. Code that writes the
''' double-underscore fields directly bypasses this pairing.
''' </summary>
Protected Friend Property _dpiX As Double
    Get
        Return __dpiX
    End Get
    Set(value As Double)
        __dpiX = value
        __dpmmX = __dpiX / 25.4
    End Set
End Property
''' <summary>
''' Multiplicador para medir dots en el eje de las x.
''' </summary>
Public ReadOnly Property dpiX() As Double
    Get
        ' Read-only view of the paired value; the only writers are the Protected Friend setters.
        Return _dpiX
    End Get
End Property


''' <summary>
''' Multiplicador para medir dots en el eje de las y
''' </summary>
    Dim __dpiY As Double = 96.0
Protected Friend Property _dpiY As Double
    Get
        Return __dpiY
    End Get
    Set(value As Double)
        __dpiY = value
        __dpmmY = __dpiY / 25.4
    End Set
End Property
''' <summary>
''' Multiplicador para medir dots en el eje de las y.
''' </summary>
Public ReadOnly Property dpiY() As Double
    Get
        Return _dpiY
    End Get
End Property
''' <summary>
''' Multiplicador para medir dots en el eje de las x.
''' </summary>
    Dim __dpmmX As Double = 3.7795275590551185
''' <summary>
''' Converse of _dpiX: setting 4 dots per mm makes dpiX 4 * 25.4 = 101.6. The field default
''' 3.7795275590551185 is 96 / 25.4, matching the 96 dpi default.
''' </summary>
Protected Friend Property _dpmmX As Double
    Get
        Return __dpmmX
    End Get
    Set(value As Double)
        __dpmmX = value
        __dpiX = __dpmmX * 25.4
    End Set
End Property
''' <summary>
''' Multiplicador para medir dots en el eje de las x.
''' </summary>
Public ReadOnly Property dpmmX() As Double
    Get
        Return _dpmmX
    End Get
End Property
''' <summary>
''' Multiplicador para medir dots en el eje de las y
''' </summary>
    Dim __dpmmY As Double = 3.7795275590551185
''' <summary>
''' Same pairing as _dpmmX, for the y axis.
''' </summary>
Protected Friend Property _dpmmY As Double
    Get
        Return __dpmmY
    End Get
    Set(value As Double)
        __dpmmY = value
        __dpiY = __dpmmY * 25.4
    End Set
End Property
''' <summary>
''' Multiplicador para medir dots en el eje de las y.
''' </summary>
Public ReadOnly Property dpmmY() As Double
    Get
        Return _dpmmY
    End Get
End Property

''' <summary>
''' Picks the drawing branch in CurvaToCanvas: LINEAS draws a connected polyline and PUNTOS draws
''' one small square per point.
''' </summary>
Public Enum modosDibujo As Byte
    LINEAS = 0
    PUNTOS = 1
End Enum
''' <summary>
''' Lines are the default; the instance CurvaToCanvas overloads read this field on each call.
''' </summary>
Private _modoDibujo As modosDibujo = modosDibujo.LINEAS
''' <summary>
''' Modo de dibujo
''' </summary>
Public Property modoDibujo() As modosDibujo
    Get
        Return _modoDibujo
    End Get
    Set(ByVal Value As modosDibujo)
        _modoDibujo = Value
    End Set
End Property
''' <summary>
''' Draws a fixed five-point path with a red pen of thickness 1 in the current drawing mode.
''' </summary>
Public Sub signals_draw(ByVal c As System.Windows.Media.DrawingContext, ByVal layer As wpf_layer_info)
    Dim targetRectangle As New Windows.Rect(0, 0, m_layers.ActualWidth, m_layers.ActualHeight)

    Dim test As New List(Of Windows.Point)
    test.Add(New Windows.Point(0, 0))
    test.Add(New Windows.Point(100, 100))
    test.Add(New Windows.Point(500, 100))
    test.Add(New Windows.Point(500, 500))
    test.Add(New Windows.Point(1000, 500))

    CurvaToCanvas(c, test.ToArray, New System.Windows.Media.Pen(Windows.Media.Brushes.Red, 1))

End Sub

''' <summary>
'''     Funcion para la preparacion para dibujado utilizando el circularBuffer.escalar()
'''     El circularBuffer no es inmutable, una nueva curva es devuelta en "puntosSalida"
''' </summary>
''' <returns>enums.informacion_dibujarCurva</returns>
Public Shared Function PrepararCurva(ByRef puntosEntrada As circularBuffer.circularBuffer(Of Double), ByRef puntosSalida As circularBuffer_point, ByVal dpmmX As Single, ByVal inputPpmm As Single, ByVal minimoY As Single, ByVal maximoY As Single,
                                     ByVal output_rect As Windows.Rect,
                                     ByVal startIndex As Integer,
                                     ByVal cantidadPuntos As Integer,
                                     ByVal fromPreviousPoint As Boolean,
                                     ByRef lastPoint As Windows.Point,
                                     ByVal modoVertical As enums.modosVertical,
                                     ByVal modoHorizontal As enums.modosHorizontal) As enums.informacion_dibujarCurva

    ' Copies the chosen window of samples into a new point buffer as (sample index, value), works
    ' out the vertical range, and passes both to escalar. escalar fills puntosSalida and lastPoint
    ' and supplies the return value.
    Dim y As Single
    Dim minimo As Single
    Dim maximo As Single

    Dim startInputSample As Single
    Dim endInputSample As Single

    ' Null input or fewer than two samples returns NO_OK and leaves puntosSalida and lastPoint
    ' untouched.
    If puntosEntrada Is Nothing Then Return enums.informacion_dibujarCurva.NO_OK
    If puntosEntrada.count < 2 Then Return enums.informacion_dibujarCurva.NO_OK

    Dim tmp_curve As New circularBuffer_point(CUInt(puntosEntrada.count))

    ' Zero means all samples. Example: count 100, startIndex 10, cantidadPuntos 0 gives an end of
    ' 109, which is then clamped to 99.
    If cantidadPuntos = 0 Then cantidadPuntos = puntosEntrada.count

    ' Only these three horizontal modes set the window; for any other mode start and end stay 0,
    ' so just sample 0 is copied and the source width is 0.
    Select Case modoHorizontal
        Case enums.modosHorizontal.FIXED_MOVING, enums.modosHorizontal.AUTOSIZE, enums.modosHorizontal.FIXED_RESTART
            startInputSample = startIndex
            endInputSample = startIndex + cantidadPuntos - 1
    End Select

    ' Only the end is clamped; startIndex is used as given.
    If endInputSample >= puntosEntrada.count Then endInputSample = puntosEntrada.count - 1

    ' AUTOSIZE seeds from the first sample and widens in the loop. FIXED_CENTERED only seeds and never
    ' widens. FIXED takes the caller's limits.
    Select Case modoVertical
        Case enums.modosVertical.AUTOSIZE, enums.modosVertical.FIXED_CENTERED
            minimo = puntosEntrada(startInputSample)
            maximo = puntosEntrada(startInputSample)
        Case enums.modosVertical.FIXED
            minimo = minimoY
            maximo = maximoY
    End Select

    tmp_curve.clear()

    ' The bounds are inclusive and each X is the sample index. Under AUTOSIZE, values 3, 7 and -2
    ' widen the range to minimum -2 and maximum 7, a height of 9.
    For i = startInputSample To endInputSample
        y = puntosEntrada(i)
        If modoVertical = enums.modosVertical.AUTOSIZE Then
            If y > maximo Then maximo = y
            If y < minimo Then minimo = y
        End If
        tmp_curve.add(New System.Windows.Point(i, puntosEntrada(i)))
    Next

    ' The source rectangle spans end minus start samples across and maximo minus minimo up. Under
    ' FIXED_CENTERED that height is 0 because minimo and maximo both hold the first sample.
    ' Omitted arguments take escalar's defaults.
    Return tmp_curve.escalar(New Windows.Rect(startInputSample, minimo, endInputSample - startInputSample, maximo - minimo), output_rect, dpmmX, inputPpmm, puntosSalida, , modoHorizontal, modoVertical, , fromPreviousPoint, lastPoint)
End Function
''' <summary>
'''     Funcion para la preparacion para dibujado utilizando el circularBuffer.escalar()
'''     El circularBuffer no es inmutable, una nueva curva es devuelta en "puntosSalida"
''' </summary>
''' <returns>enums.informacion_dibujarCurva</returns>
Public Shared Function PrepararCurva(ByRef puntosEntrada() As Double, ByRef puntosSalida As circularBuffer_point, ByVal dpmmX As Single, ByVal inputPpmm As Single, ByVal minimoY As Single, ByVal maximoY As Single,
                                     ByVal output_rect As Windows.Rect,
                                     ByVal startIndex As Integer,
                                     ByVal cantidadPuntos As Integer,
                                     ByVal fromPreviousPoint As Boolean,
                                     ByRef lastPoint As Windows.Point,
                                     ByVal modoVertical As enums.modosVertical,
                                     ByVal modoHorizontal As enums.modosHorizontal) As enums.informacion_dibujarCurva

    ' Same steps as the circular-buffer overload, over a plain Double array. The Single window
    ' bounds are turned into array indices with CInt.
    Dim y As Single
    Dim minimo As Single
    Dim maximo As Single

    Dim startInputSample As Single
    Dim endInputSample As Single

    If puntosEntrada Is Nothing Then Return enums.informacion_dibujarCurva.NO_OK
    If puntosEntrada.Count < 2 Then Return enums.informacion_dibujarCurva.NO_OK

    ' The buffer is sized to the whole input, even when only a window is copied into it.
    Dim tmp_curve As New circularBuffer_point(CUInt(puntosEntrada.Count))

    If cantidadPuntos = 0 Then cantidadPuntos = puntosEntrada.Count

    Select Case modoHorizontal
        Case enums.modosHorizontal.FIXED_MOVING, enums.modosHorizontal.AUTOSIZE, enums.modosHorizontal.FIXED_RESTART
            startInputSample = startIndex
            endInputSample = startIndex + cantidadPuntos - 1
    End Select

    If endInputSample >= puntosEntrada.Count Then endInputSample = puntosEntrada.Count - 1

    Select Case modoVertical
        Case enums.modosVertical.AUTOSIZE, enums.modosVertical.FIXED_CENTERED
            minimo = CSng(puntosEntrada(CInt(startInputSample)))
            maximo = CSng(puntosEntrada(CInt(startInputSample)))
        Case enums.modosVertical.FIXED
            minimo = minimoY
            maximo = maximoY
    End Select

    tmp_curve.clear()

    ' Index and value are stored as in the other overload, so results match for the same data.
    For i = startInputSample To endInputSample
        y = CSng(puntosEntrada(CInt(i)))
        If modoVertical = enums.modosVertical.AUTOSIZE Then
            If y > maximo Then maximo = y
            If y < minimo Then minimo = y
        End If
        tmp_curve.add(New System.Windows.Point(i, puntosEntrada(CInt(i))))
    Next

    Return tmp_curve.escalar(New Windows.Rect(startInputSample, minimo, endInputSample - startInputSample, maximo - minimo), output_rect, dpmmX, inputPpmm, puntosSalida, , modoHorizontal, modoVertical, , fromPreviousPoint, lastPoint)
End Function
Public Sub CurvaToCanvas(ByVal c As Windows.Media.DrawingContext, ByRef puntos() As Windows.Point, ByRef pen As Windows.Media.Pen)
    ' Fewer than two points draws nothing.
    If puntos.Count > 1 Then
        Try
            ' Any exception from drawing is caught and dropped, so a failed call just leaves this
            ' curve out.
            Select Case _modoDibujo

                Case modosDibujo.LINEAS
                    'extraido de datasheet "Rendering: Drawing Backgrounds and Borders"
                    Dim streamGeom As New System.Windows.Media.StreamGeometry()

                    Using stmGeomCntxt As Windows.Media.StreamGeometryContext = streamGeom.Open()
                        ' The figure is neither filled nor closed, so passing pen.Brush as fill
                        ' has no visible effect and only the stroke appears.
                        stmGeomCntxt.BeginFigure(puntos(0), False, False)
                        stmGeomCntxt.PolyLineTo(puntos, True, False)
                    End Using
                    ' Freezing makes the geometry read-only before it is handed to the drawing
                    ' context.
                    streamGeom.Freeze()

                    c.DrawGeometry(pen.Brush, pen, streamGeom)

                Case modosDibujo.PUNTOS

                    For Each p In puntos
                        ' Each square has the pen's thickness as its side and its top-left corner
                        ' at the point, so dots sit below and to the right of the true positions.
                        c.DrawRectangle(pen.Brush, pen, New Windows.Rect(p, New Windows.Size(pen.Thickness, pen.Thickness)))
                    Next
            End Select
        Catch ex As Exception

        End Try
    End If
End Sub

Public Sub CurvaToCanvas(ByVal g As Graphics, ByRef puntos() As PointF, ByRef pen As Pen)
    ' Passes the instance's current drawing mode to the shared overload.
    CurvaToCanvas(g, puntos, pen, _modoDibujo)
End Sub
Public Shared Sub CurvaToCanvas(ByVal g As Graphics, ByRef puntos() As PointF, ByRef pen As Pen, ByVal modoDibujo As modosDibujo)
    ' DrawLines needs at least two points, which this guard ensures; errors inside are caught and
    ' dropped as in the WPF overload.
    If puntos.Count > 1 Then
        Try
            Select Case modoDibujo

                Case modosDibujo.LINEAS
                    g.DrawLines(pen, puntos.ToArray)
                Case modosDibujo.PUNTOS
                    ' The squares use a solid brush in the pen's colour, with the pen width as
                    ' their side. The brush is disposed after the loop.
                    Dim SolidBrush As New SolidBrush(pen.Color)
                    For Each p As PointF In puntos.ToArray
                        g.FillRectangle(SolidBrush, New RectangleF(p, New SizeF(pen.Width, pen.Width)))
                    Next
                    SolidBrush.Dispose()
            End Select
        Catch ex As Exception

        End Try
    End If
End Sub

Private Sub canvas_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
    ' Subscribers add their layers here first, so the full Redraw that follows can draw them. DPI
    ' is read only by create, not on Loaded.
    RaiseEvent createLayers()
    Me.Draw(wpf_layer_info.ChangeType.Redraw)
End Sub

Public Sub Draw(ByVal change As wpf_layer_info.ChangeType)
    ' Lets m_layers decide which layers to repaint for this kind of change.
    m_layers.Draw(change)
End Sub
Public Sub Draw(ByVal layerIndex As Integer)
    ' Repaints one layer by its index in m_layers.
    m_layers.Draw(layerIndex)
End Sub

End Class
