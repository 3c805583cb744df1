Imports System.Windows
Imports System.Windows.Media

''' <summary>
'''  A class with the parameters and data of channels for GDI 
''' </summary>
Public Class ecg_channel
    Public Property config_visible As Boolean = True  ' Visible ?
    Public Property config_is_first_row As Boolean = False ' Es la primera fila ?
    Public Property config_is_first_column As Boolean = False ' Es la primera columna ?
    Public Property config_draw_time_start As Boolean = False  ' Dibujar el tiempo al principio de canal ?
    Public Property config_draw_time_end As Boolean = False  ' Dibujar el tiempo al final del canal ?
    Public Property config_draw_refence_points As Boolean = False  ' Dibujar la silueta de los puntos del complejo P QRS T
    Public Property config_draw_qrs_mark As Boolean = False  ' Marcar los QRS R
    Private _derivation As ecg_derivation.ecg_derivations = ecg_derivation.ecg_derivations.I  ' Channel derivation
    Public Property derivation As ecg_derivation.ecg_derivations
        Get
            Return _derivation
        End Get
        Set(value As ecg_derivation.ecg_derivations)
            _derivation = value
        End Set
    End Property

    Private _input_start_index As Integer = 0 ' Channel index start for input
    Public Property input_start_index As Integer
        Get
            Return _input_start_index
        End Get
        Set(value As Integer)
            _input_start_index = value
        End Set
    End Property

    Private _input_end_index As Integer = 0 ' Channel index end for input
    Public Property input_end_index As Integer
        Get
            Return _input_end_index
        End Get
        Set(value As Integer)
            _input_end_index = value
        End Set
    End Property

    ''' <summary>
    ''' These are fractions from 0 to 1 of the whole drawing area. The default covers all of it.
    ''' </summary>
    Public output_draw_area_percent As New System.Windows.Rect(0, 0, 1, 1)  ' Channel region for output (in percentage for resolution adaptation)
    Public output_draw_area As New System.Windows.Rect(0, 0, 0, 0)  ' Channel region for output (in pixels), used for drawing rectangle, text vtc
    Public output_draw_area_mm As Size  ' Channel region for output (in mm)
    Public output_draw_area_mV As New System.Windows.Rect(0, 0, 0, 0)  ' Channel region for output (in mV)
    Private _output_rotated As Boolean = False
    Public Property output_rotated As Boolean
        Get
            Return _output_rotated
        End Get
        Set(value As Boolean)
            _output_rotated = value
        End Set
    End Property
    ' Output direct draw
    Public output_draw_pen_signal As Pen = New System.Windows.Media.Pen(System.Windows.Media.Brushes.White, 1.0)
    Public output_draw_pen_signal_gdi As System.Drawing.Pen = New System.Drawing.Pen(System.Drawing.Color.GreenYellow, 1.0)
    ' Channel text
    Private _output_brush_text As Brush
    Public Property output_brush_text As Brush
        Get
            Return _output_brush_text
        End Get
        Set(value As Brush)
            _output_brush_text = value
        End Set
    End Property
    Private _output_backbrush_text As Brush
    Public Property output_backbrush_text As Brush
        Get
            Return _output_backbrush_text
        End Get
        Set(value As Brush)
            _output_backbrush_text = value
        End Set
    End Property
    Private _output_measurements_brush_text As Brush
    Public Property output_measurements_brush_text As Brush
        Get
            Return _output_measurements_brush_text
        End Get
        Set(value As Brush)
            _output_measurements_brush_text = value
        End Set
    End Property
    Private _output_measurements_pen_text As Pen
    Public Property output_measurements_pen_text As Pen
        Get
            Return _output_measurements_pen_text
        End Get
        Set(value As Pen)
            _output_measurements_pen_text = value
        End Set
    End Property
    Private _output_measurements_backbrush_text As Brush
    Public Property output_measurements_backbrush_text As Brush
        Get
            Return _output_measurements_backbrush_text
        End Get
        Set(value As Brush)
            _output_measurements_backbrush_text = value
        End Set
    End Property
    Private _channel_name As String = ""
    Public Property channel_name As String
        Get
            Return _channel_name
        End Get
        Set(value As String)
            _channel_name = value
        End Set
    End Property
    ' Input variables
    Public output_autoOffsetY As Boolean = True
    Public output_max_y As Single
    Public output_min_y As Single
    Public output_offset As System.Windows.Point
    Public manual_output_offset_mv As Single = 0
    ' Output mV data at translated points (for drawing)
    Public draw_measurements_lines_pen As New Pen(New SolidColorBrush(Color.FromArgb(192, 255, 0, 0)), 1.0) With {.DashStyle = New Media.DashStyle(New Double() {2, 4}, 4)}
    Public output_mv_points As New List(Of Point)
    Public draw_mv_pen As Pen = New Pen(New SolidColorBrush(Color.FromRgb(150, 150, 150)), 1.0)
    Private _draw_mv_brush As Brush = New SolidColorBrush(Color.FromRgb(150, 150, 150))
    Public Property draw_mv_brush As Brush
        Get
            Return _draw_mv_brush
        End Get
        Set(value As Brush)
            ' This keeps draw_mv_pen the same colour as the brush. Setting draw_mv_pen.Brush
            ' directly does not update this property.
            _draw_mv_brush = value
            draw_mv_pen.Brush = _draw_mv_brush
        End Set
    End Property
    Public output_lastPoint As System.Windows.Point = New System.Windows.Point(0, 0)
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Inside this constructor _derivation names the parameter, not the field. The assignment goes
    ''' through the derivation property.
    ''' </summary>
    Public Sub New(_derivation As ecg_derivation.ecg_derivations)
        MyBase.New()
        derivation = _derivation
    End Sub
    ''' <summary>
    ''' Maps the fractional layout rectangle onto a drawing area in pixels, then into millimetres.
    ''' Example: a width fraction of 0.5 on a 1000 px area gives 500 px, and at dpmmX 4 that is 125
    ''' mm. It zeroes the mV height, so calc_height_mV must run again before any y conversion.
    ''' </summary>
    Public Sub calc_draw_area(draw_area_width As Double, draw_area_height As Double, dpmmX As Single, dpmmY As Single)
        ' Area de dibujo
        output_draw_area.X = output_draw_area_percent.X * draw_area_width
        output_draw_area.Y = output_draw_area_percent.Y * draw_area_height
        output_draw_area.Width = output_draw_area_percent.Width * draw_area_width
        output_draw_area.Height = output_draw_area_percent.Height * draw_area_height
        output_draw_area_mm = New Size(output_draw_area.Width / dpmmX, output_draw_area.Height / dpmmY)

        ' No se ha calculado el area en la coordenada mV
        output_draw_area_mV.Height = 0
    End Sub
    ''' <summary>
    ''' Calcula el area de la coordenada "y" en unidades mV pasando a parámetro la ganancia
    ''' </summary>
    ''' <param name="gain">La ganancia en unidades mV</param>
    Sub calc_height_mV(gain As ecg_gain.ecg_gains)
        ' At a gain factor of 1 this gives 10 mm per mV. A 40 mm channel spans 4 mV at x1 and 2 mV
        ' at x2. The span is centred on 0 mV.
        With output_draw_area_mV
            .Height = output_draw_area_mm.Height / 10 / ecg_gain.GetValue(gain)
            ' Punto de inicio Y 0 en el centro ( en mV) = -(.Height / 2)
            .Y = -(.Height / 2)
        End With
    End Sub
    ''' <summary>
    ''' Calcula el area de la coordenada y en unidades mV pasando la ganancia previamente calculada
    ''' </summary>
    ''' <param name="min_max">Mínimo y máximo en unidades mV</param>
    Sub calc_height_mV(min_max As typedefs.strMinMax, scale As Single)
        ' Example: min -1, max 3, med 1 and scale 1 give a height of 4 and a Y of 1 - 2 = -1.
        With output_draw_area_mV
            .Height = scale * (min_max.max - min_max.min)
            .Y = min_max.med * scale - .Height / 2
        End With
    End Sub
    ''' <summary>
    ''' Retorna el índice de un punto del área x de dibujo
    ''' </summary>
    ''' <param name="output_x">Coordenada x del área de dibujo</param>
    ''' <returns>Indice de la coordenada x</returns>
    Public Function get_input_from_outut_x(output_x As Integer) As Single
        ' This is a linear map from a pixel x to a sample index. Example: with Left 100, Width 500
        ' and indices 0 to 1000, x = 350 gives 500. Width must not be zero.
        Return (output_x - output_draw_area.Left) * (input_end_index - input_start_index) / output_draw_area.Width + input_start_index
    End Function

    Public Function get_output_from_input_x(input_x As Integer) As Single
        ' This is the inverse of get_input_from_outut_x. input_end_index must differ from
        ' input_start_index or the division is by zero.
        Return (input_x - input_start_index) * output_draw_area.Width / (input_end_index - input_start_index) + output_draw_area.Left
    End Function

    ''' <summary>
    ''' Retorna el valor en unidades mV (escalado) del área de dibujo. 
    ''' Es necesario transformar previamente la coordenada a la coordenada "input"
    ''' </summary>
    ''' <param name="input_mV">Coordenada y del area de dibujo (de la coord. input)</param>
    ''' <returns>Tamaño en las coordenadas output_(ganancia)mV del área de dibujo</returns>
    ''' <remarks>
    ''' La formula multiplica la coordenada "y" en la unidad ganancia "mV" (output_y - drawing_area_mV.Top) por el factor de escala ( output_drawig_area.Heigth / drawing_area_mV.Height ).
    ''' El factor de escala es siempre >= 1 dado que el área de dibujo siempre será mayor o igual a la coordenada ganancia "mV" (nos da el recuadro que representamos).
    ''' </remarks>
    Public Function get_scaled_output_y(input_mV As Integer) As Single
        ' Pixels per mV is output_draw_area.Height / output_draw_area_mV.Height. That mV height is
        ' zero after calc_draw_area until calc_height_mV runs. The offset already holds the mV
        ' origin and the area's top.
        Return input_mV * output_draw_area.Height / output_draw_area_mV.Height + get_output_offset_y()
    End Function
    Public Function get_output_offset_y() As Single
        ' Si el offset output_offset.Y es negativo subirá la señal
        Return (-manual_output_offset_mv - output_draw_area_mV.Top) * output_draw_area.Height / output_draw_area_mV.Height + output_offset.Y + output_draw_area.Top
    End Function
End Class
