' Lays out ECG channels on a canvas and paints each one. calc_presentacion turns a presentation
' choice into a column-major grid of channels, each with a fractional draw area, layout flags and
' a derivation. draw_channel_info then paints each channel's label and calibration pulse through a
' WPF DrawingContext, while the signal routines draw the traces into a shared WriteableBitmap with
' GDI+. The module-level drawn_mv list carries state between calls to draw_channel_info, so a
' pulse that would overlap one already drawn is skipped. The signal routines expect the top-left
' channel to be drawn first with clearBitmap set, because as calc_presentacion sets the flags only
' channel 0 wipes the bitmap before the others draw over it.
Imports comunicaciones

Imports canvas_uc.canvas
Imports ecg
Imports System.Windows
Imports System.Windows.Media

Public Module module_gui

    ''' <summary>
    ''' Holds the bounding rectangles of calibration pulses already drawn by draw_channel_info; a
    ''' later channel whose pulse edge falls inside any of them skips its own pulse.
    ''' </summary>
    Public drawn_mv As New List(Of Rect)() 'Las lineas MV se calculan por canal
    'una vez se dibujan se meten en esta lista, asi ahorramos calculos
    'cuando todos los canales han sido dibujados se resetea esta lista
    Public ecg_channels As New List(Of ecg_channel)

    ''' <summary>
    ''' Rebuilds the given list from scratch. The row and column counts fix how many channels exist,
    ''' each channel is reset, and then each one gets a fraction-of-canvas draw area and a
    ''' derivation. A presentation not listed in the first Select leaves 0 rows and 0 columns, so
    ''' the list ends up empty; the later Select lists the same presentations, so it assigns nothing
    ''' either.
    ''' </summary>
    Public Sub calc_presentacion(presentation As ecg.ecg_presentation.ecg_presentations, ByRef canales As List(Of ecg.ecg_channel))
        With canales
            .Clear()

            Dim numberOfRows As Byte = 0
            Dim numberOfColumns As Byte = 0

            Select Case presentation
                Case ecg.ecg_presentation.ecg_presentations.ECG_PRESENTATION_3x4
                    numberOfColumns = 4
                    numberOfRows = 3
                Case ecg.ecg_presentation.ecg_presentations.ECG_PRESENTATION_I_III,
                    ecg.ecg_presentation.ecg_presentations.ECG_PRESENTATION_AVR_AVF
                    numberOfColumns = 1
                    numberOfRows = 3
                Case ecg.ecg_presentation.ecg_presentations.ECG_PRESENTATION_I_III_AVR_AVF
                    numberOfColumns = 2
                    numberOfRows = 3
                Case ecg.ecg_presentation.ecg_presentations.ECG_PRESENTATION_I_V6
                    numberOfColumns = 1
                    numberOfRows = 12
                Case ecg.ecg_presentation.ecg_presentations.ECG_PRESENTATION_I_AVF_V1_V6
                    numberOfColumns = 2
                    numberOfRows = 6
                Case ecg.ecg_presentation.ecg_presentations.ECG_PRESENTATION_6x1,
                    ecg.ecg_presentation.ecg_presentations.ECG_PRESENTATION_6x1__V1_V6
                    numberOfColumns = 1
                    numberOfRows = 6
            End Select

            ' The product is at most 12 for the listed presentations, so it fits in a Byte: 3x4
            ' gives 12 channels and I_III gives 3.
            Dim totalChannels As Byte = numberOfRows * numberOfColumns
            Dim i As Byte
            For i = 1 To totalChannels
                .Add(New ecg.ecg_channel)
            Next

            For Each c As ecg_channel In canales
                With c
                    ' Min starts at the largest Single and max at the smallest, so any real value
                    ' replaces both; the signal routines overwrite them from the drawn curve.
                    .output_min_y = Single.MaxValue
                    .output_max_y = Single.MinValue
                    .output_offset.Y = 0
                    ' Every flag starts false; only the grid block below turns flags on, for the
                    ' cells that need them.
                    .config_visible = False
                    .config_is_first_row = False
                    .config_is_first_column = False
                    .config_draw_time_start = False
                    .config_draw_time_end = False
                End With
            Next

            ' Guards the indexing below, which would fail on the empty list left by an unlisted
            ' presentation.
            If (numberOfRows > 0 And numberOfColumns > 0) Then
                'preparamos los canales que van a ser dibujados
                'escribiendo el area que ocupan dentro del canvas
                Dim maximo As Byte = numberOfRows * numberOfColumns - 1
                Dim salto As Byte = numberOfRows
                Dim row As Byte
                ' Channels are numbered column by column, so stepping by numberOfRows visits the
                ' top cell of each column. For ECG_PRESENTATION_3x4 that is indices 0, 3, 6 and 9.
                For row = 0 To maximo Step salto
                    canales(row).config_is_first_row = True
                Next
                ' Only channel 0, the top-left cell, is marked first column, so it is the only
                ' channel that meets the clear test in the signal routines.
                canales(0).config_is_first_column = True
                ' numberOfRows - 1 is the bottom cell of the first column, and the last index is
                ' the bottom cell of the last column, so the two time flags mark the left and
                ' right ends of the bottom row. In 3x4 these are channels 2 and 11.
                canales(numberOfRows - 1).config_draw_time_start = True
                canales(numberOfRows * numberOfColumns - 1).config_draw_time_end = True
                For iColumna = 0 To numberOfColumns - 1
                    For iFila = 0 To numberOfRows - 1
                        ' Column-major index. In ECG_PRESENTATION_I_AVF_V1_V6, channel 7 is column 1,
                        ' row 1, and gets the area (0.5, 1/6, 0.5, 1/6) of the canvas.
                        Dim channel As Integer = iColumna * numberOfRows + iFila
                        ' The coordinates are fractions of the canvas, for the caller to scale; /
                        ' on integers gives a Double in VB, so 1 / 3 is about 0.333 and not 0.
                        canales(channel).output_draw_area_percent =
                                                    New Rect(
                                                        iColumna / numberOfColumns,
                                                        iFila / numberOfRows,
                                                        1 / numberOfColumns,
                                                        1 / numberOfRows)
                        ' Every channel created above is reached by this loop, so all of them
                        ' become visible.
                        canales(channel).config_visible = True
                    Next
                Next
            End If


            ' Derivations follow the same column-major order. In ECG_PRESENTATION_3x4 the first
            ' column holds I, II, III and the second holds AVR, AVL, AVF.
            Select Case presentation
                Case ecg.ecg_presentation.ecg_presentations.ECG_PRESENTATION_I_III
                    canales(0).derivation = ecg_derivation.ecg_derivations.I
                    canales(1).derivation = ecg_derivation.ecg_derivations.II
                    canales(2).derivation = ecg_derivation.ecg_derivations.III
                Case ecg.ecg_presentation.ecg_presentations.ECG_PRESENTATION_AVR_AVF
                    canales(0).derivation = ecg_derivation.ecg_derivations.AVR
                    canales(1).derivation = ecg_derivation.ecg_derivations.AVL
                    canales(2).derivation = ecg_derivation.ecg_derivations.AVF
                ' I_III_AVR_AVF is 2 columns of 3, so column 0 gets I, II and III and column 1
                ' gets AVR, AVL and AVF; 6x1 puts the same six leads in one column.
                Case ecg.ecg_presentation.ecg_presentations.ECG_PRESENTATION_I_III_AVR_AVF,
                        ecg.ecg_presentation.ecg_presentations.ECG_PRESENTATION_6x1
                    canales(0).derivation = ecg_derivation.ecg_derivations.I
                    canales(1).derivation = ecg_derivation.ecg_derivations.II
                    canales(2).derivation = ecg_derivation.ecg_derivations.III
                    canales(3).derivation = ecg_derivation.ecg_derivations.AVR
                    canales(4).derivation = ecg_derivation.ecg_derivations.AVL
                    canales(5).derivation = ecg_derivation.ecg_derivations.AVF
                Case ecg.ecg_presentation.ecg_presentations.ECG_PRESENTATION_I_V6,
                        ecg.ecg_presentation.ecg_presentations.ECG_PRESENTATION_I_AVF_V1_V6,
                        ecg.ecg_presentation.ecg_presentations.ECG_PRESENTATION_3x4
                    canales(0).derivation = ecg_derivation.ecg_derivations.I
                    canales(1).derivation = ecg_derivation.ecg_derivations.II
                    canales(2).derivation = ecg_derivation.ecg_derivations.III
                    canales(3).derivation = ecg_derivation.ecg_derivations.AVR
                    canales(4).derivation = ecg_derivation.ecg_derivations.AVL
                    canales(5).derivation = ecg_derivation.ecg_derivations.AVF
                    canales(6).derivation = ecg_derivation.ecg_derivations.V1
                    canales(7).derivation = ecg_derivation.ecg_derivations.V2
                    canales(8).derivation = ecg_derivation.ecg_derivations.V3
                    canales(9).derivation = ecg_derivation.ecg_derivations.V4
                    canales(10).derivation = ecg_derivation.ecg_derivations.V5
                    canales(11).derivation = ecg_derivation.ecg_derivations.V6
                Case ecg.ecg_presentation.ecg_presentations.ECG_PRESENTATION_6x1__V1_V6
                    canales(0).derivation = ecg_derivation.ecg_derivations.V1
                    canales(1).derivation = ecg_derivation.ecg_derivations.V2
                    canales(2).derivation = ecg_derivation.ecg_derivations.V3
                    canales(3).derivation = ecg_derivation.ecg_derivations.V4
                    canales(4).derivation = ecg_derivation.ecg_derivations.V5
                    canales(5).derivation = ecg_derivation.ecg_derivations.V6
            End Select
        End With
    End Sub


    ''' <summary>
    ''' Builds a four-point step relative to (0,0): 2 mm of baseline at the lower level, a vertical
    ''' rise of 10 mm scaled by amplitud, then 2 mm at the upper level. Y grows downward, so +5 mm
    ''' is the lower level. With dpmmX = dpmmY = 4 and amplitud = 1, the points are (-8,20), (0,20),
    ''' (0,-20) and (8,-20). The list is cleared first, so any earlier content is replaced.
    ''' </summary>
    Public Sub calc_mv(byRef mv_points As List(Of Point),dpmmX as double, dpmmY as double, amplitud as single)
        with mv_points
            .Clear

            .Add(New point(-2 * dpmmX,5 * dpmmY * amplitud))                 'start of turn
            .Add(New point(0,5 * dpmmY * amplitud))                             'bottom left corner
            .Add(New point(0,-5 * dpmmY * amplitud))                           'top left corner
            .Add(New point(2 * dpmmX,-5 * dpmmY * amplitud))                    'end of turn
        End With
    End Sub

    ''' <summary>
    ''' Same pulse shape, but the height comes from the channel's scale. The rise spans
    ''' channel_height_mm / channel_height_mv millimetres, the height one mV takes in the channel.
    ''' For a 40 mm channel covering 4 mV with dpmmY = 4, each half is 4 * 0.5 * 40 / 4 = 20 pixels,
    ''' a 40 pixel rise. channel_height_mv must be nonzero for a finite height.
    ''' </summary>
    Public Sub calc_mv(ByRef mv_points As List(Of Point),
            dpmmX As Double,
            dpmmY As Double,
            channel_height_mm As Single,
            channel_height_mv As Single)
        With mv_points
            .Clear()

            .Add(New Point(-2 * dpmmX, dpmmY * 0.5 * channel_height_mm / channel_height_mv))                 'start of turn
            .Add(New Point(0, dpmmY * 0.5 * channel_height_mm / channel_height_mv))                             'bottom left corner
            .Add(New Point(0, -dpmmY * 0.5 * channel_height_mm / channel_height_mv))                           'top left corner
            .Add(New Point(2 * dpmmX, -dpmmY * 0.5 * channel_height_mm / channel_height_mv))                    'end of turn
        End With
    End Sub

    ''' <summary>
    ''' Draws a channel's name label and its calibration pulse, inside an optional 90 degree
    ''' rotation. The channel's output_mv_points are compared directly with graphHeight and with the
    ''' rectangles in drawn_mv, so they are expected in canvas coordinates. Indices 0 to 3 are read
    ''' in the same order calc_mv produces them.
    ''' </summary>
    Public Sub draw_channel_info(dc As DrawingContext, channel As ecg_channel,
                                 graphHeight As Single,
                                 dpmmX As Single, dpmmY As Single)
        With channel
            If .output_rotated Then
                ' A RotateTransform with no center set turns about the context origin, not about
                ' the channel area.
                Dim myRotateTransform As New RotateTransform
                myRotateTransform.Angle = 90
                dc.PushTransform(myRotateTransform)
            End If

            'texto indicador del nombre de la derivada
            Dim ft As New FormattedText(.channel_name, Globalization.CultureInfo.GetCultureInfo("en-us"),
                                        System.Windows.FlowDirection.LeftToRight,
                                        New Typeface("Consolas"),
                                        12 * dpmmX / 3.7795275590551185, .output_brush_text)
            ' The label box sits 6 mm right of and 1 mm below the top-left corner of the draw area
            ' and takes the measured size of the text. The font size scales linearly with dpmmX
            ' and reaches 12 when dpmmX equals the constant it is divided by.
            Dim rect_texto As New Rect(.output_draw_area.Left + dpmmX * 6, .output_draw_area.Top + dpmmY * 1, ft.Width, ft.Height)
            ' The background, if there is one, is painted before the text so it sits behind it.
            If Not .output_backbrush_text Is Nothing Then dc.DrawRectangle(.output_backbrush_text, Nothing, rect_texto)
            dc.DrawText(ft, rect_texto.TopLeft)

            'nos pintamos el mV
            Dim mv_points As New List(Of Point)
            calc_mv(mv_points, dpmmX, dpmmY, ecg_gain.GetValue(ViewModel.estudio_impresion.ecg_settings.ecg_gain))

            Dim signalframed As Boolean
            Dim stgeo_mv As New StreamGeometry
            Using ctx As StreamGeometryContext = stgeo_mv.Open
                ' signalframed becomes true at the first reason to skip the pulse, and each loop
                ' exits as soon as it finds one.
                signalframed = False
                'anti solapamiento de MV grande. Si se sale del canvas no mostramos el MV grande ni la info del canal
                For Each p As Point In .output_mv_points
                    ' A point above the top edge (Y below 0), or at or below graphHeight, means
                    ' the pulse would leave the layer, so the pulse is not drawn.
                    If (p.Y < 0) Then signalframed = True : Exit For 'si sobresale por la parte superior del grid
                    If (p.Y >= graphHeight) Then signalframed = True : Exit For  'si sobresale por la parte inferior del grid
                Next

                'anti solapamiento de MV grande. Si se sale de un area ya dibujada
                For Each r As Rect In drawn_mv
                    ' Indices 1 and 2 are the ends of the vertical edge of the pulse; if either
                    ' one lies inside a pulse drawn earlier, this pulse is skipped so the two do
                    ' not overlap.
                    If r.Contains(.output_mv_points(1)) Then signalframed = True : Exit For 'si en area dibujada
                    If r.Contains(.output_mv_points(2)) Then signalframed = True : Exit For 'si en area dibujada
                Next

                ' The count test keeps an empty point list from reaching BeginFigure.
                If Not signalframed _
                    And .output_mv_points.Count > 0 Then
                    ' Points 0 and 3 are opposite corners of the pulse, so this Rect bounds it.
                    ' Storing it here is what lets later calls skip pulses that would overlap it.
                    drawn_mv.Add(New Rect(.output_mv_points(0), .output_mv_points(3)))
                    ' The figure is open and unfilled, so only the stroke shows. PolyLineTo also
                    ' receives the start point, which adds a zero-length first segment.
                    ctx.BeginFigure(.output_mv_points(0), False, False)    'is filled, is closed
                    ctx.PolyLineTo(.output_mv_points, True, False)
                End If
            End Using

            ' Freezing makes the geometry read-only before it is handed to the context. When
            ' nothing was added, an empty geometry is drawn and nothing appears.
            stgeo_mv.Freeze()
            dc.DrawGeometry(.draw_mv_brush, .draw_mv_pen, stgeo_mv)

            ' Pop matches the PushTransform above, which happens only when the channel is rotated,
            ' so the context's transform stack stays balanced.
            If .output_rotated Then dc.Pop()
        End With
    End Sub

    ''' <summary>
    ''' Convenience overload: the layer's actual height becomes graphHeight, and the canvas supplies
    ''' the pixels per millimetre, all converted to Single.
    ''' </summary>
    Public Sub draw_channel_info(ByVal dc As DrawingContext, channel As ecg_channel, layer As canvas_uc.wpf_layer_info, canvas As canvas_uc.canvas)
        draw_channel_info(dc, channel, CSng(layer.ActualHeight), CSng(canvas.dpmmX), CSng(canvas.dpmmY))
    End Sub

#Region "sin PERF y bitmaps Gdi"
    ''' <summary>
    ''' Draws one channel's trace straight into the shared WriteableBitmap. It works out how many
    ''' samples fit the channel width, turns them into points with PrepararCurva, centres them
    ''' vertically if asked, draws them with GDI+ into the locked back buffer and marks the changed
    ''' strip dirty. Both early exits come before Lock, so neither leaves the bitmap locked.
    ''' </summary>
    Public Sub draw_channel_signal(dc As DrawingContext, channel As ecg_channel,
                                   width_channel_points As Single, graphHeight As Single, graphWidth As Single,
                                   dpmmX As Single, dpmmY As Single,
                                   ByRef signal_image As Controls.Image, ByRef signal_bitmap As Imaging.WriteableBitmap,
                                   clearBitmap As Boolean)
        If signal_bitmap Is Nothing Then Exit Sub
        ' The image is pointed at the bitmap on every call, so whichever bitmap is passed in is
        ' the one shown.
        signal_image.Source = signal_bitmap

        Dim input_start As Integer = 0
        Dim input_end As Integer = 0
        With channel
            'la relacion input/output // point/milimetro varia, es la velocidad
            Dim output_input_multiplyer As Single
            ' The multiplier is samples per millimetre of output. With a known point width it is
            ' points divided by millimetres. Otherwise it is the sampling rate divided by the
            ' speed setting, and the width follows from it: for 500 samples per second, a speed
            ' value of 25 and a 250 mm area, that gives 20 and 5000 points.
            If width_channel_points > 0 Then
                output_input_multiplyer = CSng(width_channel_points / .output_draw_area_mm.Width)
            Else
                output_input_multiplyer = CSng(ViewModel.estudio_impresion.ecg_description.sampling_freq / ecg_speed.GetValue(appCfg.ecg_speed))
                width_channel_points = CSng(.output_draw_area_mm.Width * output_input_multiplyer)
            End If

            Dim signal_filterd As Double() = ViewModel.estudio_impresion.getOutputData(channel.derivation)
            If signal_filterd Is Nothing Then Exit Sub

            input_start = 0 'start_index
            ' input_end holds the window length, not an end index; the end index is stored below
            ' as start plus length. Assigning the Single to an Integer rounds it.
            input_end = width_channel_points 'end_index
            ' A window longer than the signal starts at its first sample.
            If input_start + input_end > signal_filterd.Count Then
                input_start = Math.Max(signal_filterd.Count - input_end, 0)
            End If
            .input_start_index = input_start
            .input_end_index = input_start + input_end

            ' Capacity is the sample count plus two. PrepararCurva fills this buffer with output
            ' points for the chosen window, using the mV range and draw area passed to it.
            Dim cbCurva As New circularBuffer.circularBuffer_point(signal_filterd.Count + 2)
            PrepararCurva(signal_filterd, cbCurva,
                          dpmmX, output_input_multiplyer, .output_draw_area_mV.Top, .output_draw_area_mV.Bottom,
                          .output_draw_area,
                          input_start, input_end, False,
                          channel.output_lastPoint,
                          circularBuffer.enums.modosVertical.FIXED, circularBuffer.enums.modosHorizontal.FIXED_RESTART)

            ' Lock must come before the GDI+ bitmap is created over BackBuffer. That bitmap writes
            ' into the same memory, so drawing through g changes the WriteableBitmap directly.
            signal_bitmap.Lock()
            Using bmpS As New System.Drawing.Bitmap(signal_bitmap.PixelWidth, signal_bitmap.PixelHeight, signal_bitmap.BackBufferStride, System.Drawing.Imaging.PixelFormat.Format32bppPArgb, signal_bitmap.BackBuffer)
                Dim g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bmpS)
                If cbCurva.count > 0 Then
                    ' The extremes come from the points before any offset is applied.
                    .output_max_y = CSng(cbCurva.max.Y)
                    .output_min_y = CSng(cbCurva.min.Y)
                    ' Auto offset centres the trace: with min 100 and max 140 the offset is -120,
                    ' the negative of the curve's midpoint. get_output_offset_y then supplies the
                    ' shift applied to each point.
                    If (.output_autoOffsetY) Then .output_offset.Y = -(.output_max_y + .output_min_y) / 2
                    For i As Integer = 0 To cbCurva.count - 1
                        ' Only Y is shifted here; the measurement variant also applies
                        ' output_offset.X.
                        cbCurva.buffer(i).Offset(0, channel.get_output_offset_y())
                    Next
                End If

                If clearBitmap Then
                    ' Only the top-left channel clears, and only the graphWidth by graphHeight
                    ' region. The graph is wiped once per pass, and the channels drawn after it
                    ' add to the same picture; drawing that channel later would erase traces
                    ' already drawn.
                    If (channel.config_is_first_row And channel.config_is_first_column) Then
                        g.SetClip(New System.Drawing.Rectangle(0, 0, graphWidth, graphHeight))
                        g.Clear(System.Drawing.Color.Transparent)
                        g.ResetClip()
                    End If
                End If

                If cbCurva.count > 0 Then
                    ' CurvaToCanvas draws the offset points as connected lines with the channel's
                    ' GDI+ pen.
                    CurvaToCanvas(g, cbCurva.toArray_pointf(), .output_draw_pen_signal_gdi, canvas_uc.canvas.modosDibujo.LINEAS)
                End If

                g.Dispose()
                bmpS.Dispose()
            End Using


            'invalidamos la region de la curva actualizada
            Dim rectLibre As New Rect
            ' The dirty strip runs from the first curve point to the last plus 2 pixels across,
            ' and covers the whole channel area vertically. A negative span becomes a width of 0.
            rectLibre.X = cbCurva.item(0).X
            rectLibre.Y = channel.output_draw_area.Top
            rectLibre.Width = IIf(cbCurva.last_item.X - cbCurva.item(0).X + 2 >= 0, cbCurva.last_item.X - cbCurva.item(0).X + 2, 0)
            rectLibre.Height = channel.output_draw_area.Height

            ' Negative origins are pulled back to 0 so the rectangle starts inside the bitmap;
            ' AddDirtyRect rejects rectangles outside its bounds.
            If rectLibre.X < 0 Then rectLibre.X = 0
            If rectLibre.Y < 0 Then rectLibre.Y = 0
            ' Overflow past the right edge is trimmed. For a bitmap width of 1000, with X at 900
            ' and a width of 150, the right edge is 1050, the overflow is 51 and the width left is
            ' 99; if the overflow exceeds the width, the width becomes 0.
            If rectLibre.Right >= signal_bitmap.Width - 1 Then rectLibre.Width = rectLibre.Width - IIf(rectLibre.Right - signal_bitmap.Width + 1 <= rectLibre.Width, rectLibre.Right - signal_bitmap.Width + 1, rectLibre.Width)
            If rectLibre.Bottom >= signal_bitmap.Height - 1 Then rectLibre.Height = rectLibre.Height - IIf(rectLibre.Bottom - signal_bitmap.Height + 1 <= rectLibre.Height, rectLibre.Bottom - signal_bitmap.Height + 1, rectLibre.Height)
            ' A zero-size rectangle is not added.
            If rectLibre.Width > 0 And rectLibre.Height > 0 Then
                signal_bitmap.AddDirtyRect(New Int32Rect(CInt(rectLibre.X),
                                                         CInt(rectLibre.Y),
                                                         CInt(rectLibre.Width),
                                                         CInt(rectLibre.Height)))
            End If
            ' Unlocking after the dirty rect is added lets WPF copy the marked region to what is
            ' displayed.
            signal_bitmap.Unlock()
        End With
    End Sub

    ''' <summary>
    ''' Same steps as draw_channel_signal, with three differences: the data comes from
    ''' getOutputData_meas, the window is not checked against the signal length, and points are
    ''' shifted by output_offset.X as well as Y.
    ''' </summary>
    Public Sub draw_channel_signal_measurement(dc As DrawingContext, channel As ecg_channel,
                                               width_channel_points As Single, graphHeight As Single, graphWidth As Single,
                                               dpmmX As Single, dpmmY As Single,
                                               ByRef signal_image As Controls.Image, ByRef signal_bitmap As Imaging.WriteableBitmap,
                                               clearBitmap As Boolean)
        If signal_bitmap Is Nothing Then Exit Sub
        signal_image.Source = signal_bitmap

        Dim input_start As Integer = 0
        Dim input_end As Integer = 0
        With channel
            'la relacion input/output // point/milimetro varia, es la velocidad
            Dim output_input_multiplyer As Single
            If width_channel_points > 0 Then
                output_input_multiplyer = CSng(width_channel_points / .output_draw_area_mm.Width)
            Else
                output_input_multiplyer = CSng(ViewModel.estudio_impresion.ecg_description.sampling_freq / ecg_speed.GetValue(appCfg.ecg_speed))
                width_channel_points = CSng(.output_draw_area_mm.Width * output_input_multiplyer)
            End If

            Dim signal_filterd As Double() = ViewModel.estudio_impresion.getOutputData_meas(channel.derivation)
            If signal_filterd Is Nothing Then Exit Sub

            input_start = 0 'start_index
            input_end = width_channel_points 'end_index
            .input_start_index = input_start
            .input_end_index = input_start + input_end

            Dim cbCurva As New circularBuffer.circularBuffer_point(signal_filterd.Count + 2)
            Dim information As circularBuffer.enums.informacion_dibujarCurva = PrepararCurva(signal_filterd, cbCurva,
                          dpmmX, output_input_multiplyer, .output_draw_area_mV.Top, .output_draw_area_mV.Bottom,
                          .output_draw_area,
                          input_start, input_end, False,
                          channel.output_lastPoint,
                          circularBuffer.enums.modosVertical.FIXED, circularBuffer.enums.modosHorizontal.FIXED_RESTART)

            signal_bitmap.Lock()
            Using bmpS As New System.Drawing.Bitmap(signal_bitmap.PixelWidth, signal_bitmap.PixelHeight, signal_bitmap.BackBufferStride, System.Drawing.Imaging.PixelFormat.Format32bppPArgb, signal_bitmap.BackBuffer)
                Dim g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bmpS)
                If cbCurva.count > 0 Then
                    .output_max_y = CSng(cbCurva.max.Y)
                    .output_min_y = CSng(cbCurva.min.Y)
                    If (.output_autoOffsetY) Then .output_offset.Y = -(.output_max_y + .output_min_y) / 2
                    For i As Integer = 0 To cbCurva.count - 1
                        ' The X shift moves the trace sideways by the same amount
                        ' draw_channel_dynamicInfo adds to its marker lines, so markers and trace
                        ' line up.
                        cbCurva.buffer(i).Offset(.output_offset.X, .get_output_offset_y())
                    Next
                End If

                If clearBitmap Then
                    ' As in draw_channel_signal, only the top-left channel clears the graph area
                    ' before drawing.
                    If (channel.config_is_first_row And channel.config_is_first_column) Then
                        g.SetClip(New System.Drawing.Rectangle(0, 0, graphWidth, graphHeight))
                        g.Clear(System.Drawing.Color.Transparent)
                        g.ResetClip()
                    End If
                End If

                If cbCurva.count > 0 Then
                    CurvaToCanvas(g, cbCurva.toArray_pointf(),
                                  .output_draw_pen_signal_gdi, canvas_uc.canvas.modosDibujo.LINEAS)
                End If

                g.Dispose()
                bmpS.Dispose()
            End Using


            'invalidamos la region de la curva actualizada
            Dim rectLibre As New Rect
            rectLibre.X = cbCurva.item(0).X
            rectLibre.Y = channel.output_draw_area.Top
            rectLibre.Width = IIf(cbCurva.last_item.X - cbCurva.item(0).X + 2 >= 0, cbCurva.last_item.X - cbCurva.item(0).X + 2, 0)
            rectLibre.Height = channel.output_draw_area.Height

            If rectLibre.X < 0 Then rectLibre.X = 0
            If rectLibre.Y < 0 Then rectLibre.Y = 0
            ' Same right and bottom trimming as in draw_channel_signal, keeping the dirty
            ' rectangle inside the bitmap.
            If rectLibre.Right >= signal_bitmap.Width - 1 Then rectLibre.Width = rectLibre.Width - IIf(rectLibre.Right - signal_bitmap.Width + 1 <= rectLibre.Width, rectLibre.Right - signal_bitmap.Width + 1, rectLibre.Width)
            If rectLibre.Bottom >= signal_bitmap.Height - 1 Then rectLibre.Height = rectLibre.Height - IIf(rectLibre.Bottom - signal_bitmap.Height + 1 <= rectLibre.Height, rectLibre.Bottom - signal_bitmap.Height + 1, rectLibre.Height)
            If rectLibre.Width > 0 And rectLibre.Height > 0 Then
                signal_bitmap.AddDirtyRect(New Int32Rect(CInt(rectLibre.X),
                                                         CInt(rectLibre.Y),
                                                         CInt(rectLibre.Width),
                                                         CInt(rectLibre.Height)))
            End If
            signal_bitmap.Unlock()
        End With
    End Sub

#End Region

    ''' <summary>
    ''' Draws six vertical lines across the full height of the channel area, at the start and end
    ''' sample positions of P, QRS and T held by the study. Each position is mapped from input
    ''' sample to output X by the channel, then shifted by output_offset.X, the same shift the
    ''' measurement trace receives.
    ''' </summary>
    Public Sub draw_channel_dynamicInfo(dc As DrawingContext, channel As ecg_channel, dpmmX As Single, dpmmY As Single)
        With channel
            Dim px As Double = .get_output_from_input_x(ViewModel.estudio_impresion.meas_p_start) + .output_offset.X
            dc.DrawLine(.draw_measurements_lines_pen, New Point(px, .output_draw_area.Bottom), New Point(px, .output_draw_area.Top))
            px = .get_output_from_input_x(ViewModel.estudio_impresion.meas_p_end) + .output_offset.X
            dc.DrawLine(.draw_measurements_lines_pen, New Point(px, .output_draw_area.Bottom), New Point(px, .output_draw_area.Top))

            px = .get_output_from_input_x(ViewModel.estudio_impresion.meas_qrs_start) + .output_offset.X
            dc.DrawLine(.draw_measurements_lines_pen, New Point(px, .output_draw_area.Bottom), New Point(px, .output_draw_area.Top))
            px = .get_output_from_input_x(ViewModel.estudio_impresion.meas_qrs_end) + .output_offset.X
            dc.DrawLine(.draw_measurements_lines_pen, New Point(px, .output_draw_area.Bottom), New Point(px, .output_draw_area.Top))

            px = .get_output_from_input_x(ViewModel.estudio_impresion.meas_t_start) + .output_offset.X
            dc.DrawLine(.draw_measurements_lines_pen, New Point(px, .output_draw_area.Bottom), New Point(px, .output_draw_area.Top))
            px = .get_output_from_input_x(ViewModel.estudio_impresion.meas_t_end) + .output_offset.X
            dc.DrawLine(.draw_measurements_lines_pen, New Point(px, .output_draw_area.Bottom), New Point(px, .output_draw_area.Top))
        End With
    End Sub

    ''' <summary>
    ''' Returns the value a given fraction of the way from _start to _end, rounded to an integer.
    ''' Math.Round sends halves to the even neighbour: from 0 to 255 at 0.5, the raw 127.5 becomes
    ''' 128, and at 0.25 the raw 63.75 becomes 64. Fractions outside 0 to 1 extrapolate past either
    ''' end.
    ''' </summary>
    Public Function LinearInterp(ByVal _start As Integer, ByVal _end As Integer, ByVal percentage As Single) As Integer
        Return _start + Int(Math.Round(percentage * (_end - _start)))
    End Function
    ''' <summary>
    ''' Blends two colours channel by channel, alpha included: 0 gives color1 and 1 gives color2.
    ''' Because each component comes from LinearInterp, a percentage outside 0 to 1 can produce a
    ''' component outside 0 to 255, and Color.FromArgb throws ArgumentException for such a
    ''' component.
    ''' </summary>
    Public Function colorMixer(ByVal color1 As System.Drawing.Color, ByVal color2 As System.Drawing.Color, ByVal percentage As Single) As System.Drawing.Color
        Return System.Drawing.Color.FromArgb(LinearInterp(color1.A, color2.A, percentage),
                             LinearInterp(color1.R, color2.R, percentage),
                             LinearInterp(color1.G, color2.G, percentage),
                             LinearInterp(color1.B, color2.B, percentage))
    End Function
End Module
