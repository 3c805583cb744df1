Imports circularBuffer
Imports System.Windows

Public Class circularBuffer_tests

    ''' <summary>
    ''' Capacity 100 exceeds every input these tests pass, so the values come back in order with
    ''' nothing overwritten.
    ''' </summary>
    Private Shared Function doubles(ParamArray v As Double()) As circularBuffer(Of Double)
        Dim b As New circularBuffer(Of Double)(100)
        b.addRange(v)
        Return b
    End Function

    <Fact>
    Public Sub store_and_read_wraps_around()
        ' Six adds into capacity 4 overwrite 1 and 2: index 0 is the oldest value kept (3) and
        ' index 3 the newest (6).
        Dim b As New circularBuffer_single(4)
        For i = 1 To 6
            b.add(i)
        Next
        Assert.Equal(4, CInt(b.count))
        Assert.Equal(3.0F, b(0))
        Assert.Equal(6.0F, b(3))
        Assert.Equal(New Single() {3, 4, 5, 6}, b.toArray())
    End Sub

    <Fact>
    Public Sub max_min_tracking_and_reset()
        Dim b As New circularBuffer_single(10)
        b.addRange_MaxMin(New Single() {3, -2, 7})
        Assert.Equal(7.0F, b.max)
        Assert.Equal(-2.0F, b.min)
        ' Adding 3, −2 and 7 left max 7 and min −2. reset_MaxMin moves those to maxPrev and
        ' minPrev, and the next item alone then sets both max and min.
        b.reset_MaxMin()
        b.addItem_MaxMin(1)
        Assert.Equal(1.0F, b.max)
        Assert.Equal(1.0F, b.min)
        Assert.Equal(7.0F, b.maxPrev)
        Assert.Equal(-2.0F, b.minPrev)
    End Sub

    <Fact>
    Public Sub escalar_fixed_restart_keeps_sine_inside_and_restarts_at_right_edge()
        ' Four sine periods of 50 samples fill the input rectangle (0, −1, 199, 2): x runs from 0
        ' to 199 and y from −1 to 1.
        Dim curva As New circularBuffer_point(200)
        For i = 0 To 199
            curva.add(New Point(i, Math.Sin(2 * Math.PI * i / 50)))
        Next
        Dim salida As New circularBuffer_point(300)
        Dim area As New Rect(10, 20, 100, 51)
        ' Same argument form as canvas.PrepararCurva: updated_output_rect and forceIntoRegion left out.
        Dim r = curva.escalar(New Rect(0, -1, 199, 2), area, 1, 1, salida, , modosHorizontal.FIXED_RESTART, modosVertical.FIXED)
        ' With 200 points and a 100-wide target at one unit per sample, escalar reports RESTART
        ' and keeps 100 points. The first is on the left edge at x 10 with y 45, near the middle
        ' of the band from 20 to 71.
        Assert.Equal(informacion_dibujarCurva.RESTART, r)
        Assert.Equal(100, salida.count)
        Assert.Equal(New Point(10, 45), salida(0))
        ' x must lie in [10, 110) and y in [20, 71]: the right edge is excluded, but the bottom
        ' edge is included.
        For Each p In salida.toArray()
            Assert.True(p.X >= area.Left AndAlso p.X < area.Right AndAlso p.Y >= area.Top AndAlso p.Y <= area.Bottom, p.ToString())
        Next
    End Sub

    <Fact>
    Public Sub wrapped_buffer_after_removeFirst_and_resize()
        Dim b As New circularBuffer(Of Double)(5)
        ' Capacity 5 keeps 3 to 7, and removeFirst then drops 3 from the wrapped buffer.
        b.addRange(New Double() {1, 2, 3, 4, 5, 6, 7})
        b.removeFirst()
        Assert.Equal(New Double() {4, 5, 6, 7}, b.toArray())
        Dim p As New circularBuffer_point(3)
        For i = 1 To 4
            p.add(New Point(i, i))
        Next
        p.removeFirst()
        Assert.Equal(New System.Drawing.PointF() {New System.Drawing.PointF(3, 3), New System.Drawing.PointF(4, 4)}, p.toArray_pointf())
        ' toArray_int flattens each kept point into X and then Y.
        Assert.Equal(New Integer() {3, 3, 4, 4}, p.toArray_int())
        ' A new size loses every sample.
        b.size = 2
        ' Only the 9 added after resizing to 2 is left.
        b.add(9)
        Assert.Equal(New Double() {9}, b.toArray())
    End Sub

    <Fact>
    Public Sub escalar_autosize_keeps_the_last_sample()
        Dim curva As New circularBuffer_point(20)
        For i = 0 To 10
            curva.add(New Point(i, i))
        Next
        Dim salida As New circularBuffer_point(20)
        curva.escalar(New Rect(0, 0, 10, 10), New Rect(0, 0, 100, 100), 1, 1, salida)
        ' All 11 samples come out. The last one, on the input's right edge, lands at x 99 inside
        ' the 100-wide output.
        Assert.Equal(11, salida.count)
        Assert.Equal(99.0, salida.last_item.X, 3)
    End Sub

    <Fact>
    Public Sub moving_average_through_clone()
        ' ecg clones every filter once per lead, so the clone is what runs.
        Dim f = DirectCast(New filter_ma("ma", 4, 100).clone(), filter_ma)
        Assert.Equal("ma", f.name)
        ' With a window of 4 and earlier samples counting as 0, the outputs are 8/4 = 2, 16/4 = 4,
        ' 24/4 = 6, then 8 once the window is full; the return value is the last output.
        Assert.Equal(8.0, f.execute(doubles(8, 8, 8, 8, 8, 8)))
        Assert.Equal(New Double() {2, 4, 6, 8, 8, 8}, f.salida.toArray())
        ' At index 1 only samples 0 and 1 exist, so the result is 16/4 = 4.
        Assert.Equal(4.0, f.execute(doubles(8, 8, 8), 1))
    End Sub

    Private Shared Function cascada() As filter_iir
        ' y[n] = 0.5 x[n] + 0.5 x[n-1] + 0.9 y[n-1], then z[n] = y[n] + 0.5 z[n-1].
        Return New filter_iir("iir", New filter_iir_stage() {
            New filter_iir_stage(New Double() {0.5, 0.5}, New Double() {1, -0.9}, 100, 1),
            New filter_iir_stage(New Double() {1}, New Double() {1, -0.5}, 100, 1)})
    End Function

    <Fact>
    Public Sub iir_cascade_block_mode_filters_whole_signal_through_every_stage()
        ' Single input: the stage's Single overload must take the default -1 as block mode.
        Dim x As New circularBuffer(Of Single)(10)
        x.addRange(New Single() {2, 4, 6, 0})
        Dim f = cascada()
        ' Traced by hand, stage 0 gives 1, 3.9, 8.51 and 10.659 (for example 0.5·6 + 0.5·4 +
        ' 0.9·3.9 = 8.51). Stage 1 adds half its previous output, giving 1, 4.4, 10.71 and 16.014,
        ' which is the value returned.
        Assert.Equal(16.014, f.execute(x), 6)
        ' Every input sample gets an output in every stage.
        Assert.Equal(4, f.etapas(0).salida.count)
        Assert.Equal(10.659, f.etapas(0).salida(3), 6)
        Assert.Equal(4, f.salida.count)
        Assert.Equal(1.0, f.salida(0), 6)
    End Sub

    <Fact>
    Public Sub iir_block_mode_keeps_the_feedback_once_salida_is_full()
        ' y[n] = x[n] + 0.5 y[n-1] with room for 3 outputs: the last ones must match point mode.
        Dim etapa As New filter_iir_stage(New Double() {1}, New Double() {1, -0.5}, 3, 1)
        Dim x = doubles(1, 1, 1, 1, 1, 1)
        ' The outputs run 1, 1.5, 1.75, 1.875, 1.9375 and 1.96875. The three kept are the last
        ' three, so y[n−1] kept feeding back after salida filled.
        Assert.Equal(1.96875, etapa.execute(x), 6)
        Assert.Equal(New Double() {1.875, 1.9375, 1.96875}, etapa.salida.toArray())
    End Sub

    <Fact>
    Public Sub iir_cascade_point_mode_appends_one_output_per_sample()
        Dim x As New circularBuffer(Of Single)(10)
        x.addRange(New Single() {2, 4, 6})
        Dim f = cascada()
        ' Each call returns the output for one sample and adds one entry to salida; the values
        ' match the block-mode results 1, 4.4 and 10.71.
        Assert.Equal(1.0, f.execute(x, 0), 6)
        Assert.Equal(4.4, f.execute(x, 1), 6)
        Assert.Equal(10.71, f.execute(x, 2), 6)
        Assert.Equal(3, f.salida.count)
    End Sub

    <Fact>
    Public Sub weighted_derivative_block_and_point()
        Dim f As New filter_derivada("d", New Integer() {0, 1}, New Double() {1, -1}, 2, 100)
        Dim x = doubles(1, 4, 9, 16, 25)
        ' salida holds the differences before the gain; the return value is scaled.
        Assert.Equal(18.0, f.execute(x))
        Assert.Equal(New Double() {0, 3, 5, 7, 9}, f.salida.toArray())
        Assert.Equal(18.0, f.execute(x, 4))
        Assert.Equal(9.0, f.salida.last_item)
    End Sub

    <Fact>
    Public Sub derivative_power_block()
        ' Offsets {0, 2} give x[n] − x[n−2], with 2 as the power and 0.5 as the scale: (25 − 9)² =
        ' 256, and 256 · 0.5 = 128.
        Dim f As New filter_derivada_potencia("p", New Integer() {0, 2}, New Double() {1, -1}, 2, 0.5, 100)
        Assert.Equal(128.0, f.execute(doubles(1, 4, 9, 16, 25)))
        Assert.Equal(New Double() {0, 0, 64, 144, 256}, f.salida.toArray())
    End Sub

    <Fact>
    Public Sub index_list_setter_recomputes_the_order()
        Dim f As New filter_derivada("d", New Integer() {0, 1}, New Double() {1, -1}, 1, 100)
        ' Setting index_list replaces the offsets {0, 1} with {0, 3}. The outputs are 0 until n
        ' reaches 3, then 16 − 1 = 15 and 25 − 4 = 21.
        f.index_list = New List(Of Integer) From {0, 3}
        f.execute(doubles(1, 4, 9, 16, 25))
        Assert.Equal(New Double() {0, 0, 0, 15, 21}, f.salida.toArray())
        Dim p As New filter_derivada_potencia("p", New Integer() {0, 1}, New Double() {1, -1}, 2, 1, 100)
        ' The power filter squares those same differences: 15² = 225 and 21² = 441.
        p.index_list = New List(Of Integer) From {0, 3}
        p.execute(doubles(1, 4, 9, 16, 25))
        Assert.Equal(New Double() {0, 0, 0, 225, 441}, p.salida.toArray())
    End Sub

    <Fact>
    Public Sub filter_none_passes_nothing()
        Dim f = New filter_none("none").clone()
        Assert.Equal("none", f.name)
        Assert.Equal(0.0, f.execute(doubles(5, 6, 7)))
        Assert.Null(f.salida)
    End Sub

    <Fact>
    Public Sub base_derivar_and_encontrar_flancos()
        Dim f As New filter_ma("host", 1, 100)
        Dim x As New circularBuffer(Of Int16)(10)
        x.addRange(New Int16() {1, 4, 9, 16, 25, 36})
        ' Step 2: x[n] - x[n-2], 0 for the first two samples.
        Assert.Equal(20.0F, f.Derivar(x))
        Assert.Equal(New Double() {0, 0, 8, 12, 16, 20}, f.salida.toArray())
        Assert.Equal(20.0F, f.Derivar(x, 5))

        Dim rampa As New circularBuffer(Of Single)(20)
        For i = 0 To 9
            rampa.add(i)
        Next
        ' Four differences of 2 sum to 8, squared to 64; points before 6 give 0.
        Assert.Equal(64.0F, f.EncontrarFlancos(rampa))
        Assert.Equal(New Double() {0, 0, 0, 0, 0, 0, 64, 64, 64, 64}, f.salida.toArray())
        Dim bajada As New circularBuffer(Of Single)(20)
        For i = 0 To 9
            bajada.add(-i)
        Next
        ' On a falling ramp the differences sum to −8, and the result keeps that sign: −64.
        Assert.Equal(-64.0F, f.EncontrarFlancos(bajada, 9))
    End Sub

    <Fact>
    Public Sub derivada_step_refuses_zero_and_takes_a_new_step()
        Dim f As New filter_ma("host", 1, 100)
        Dim x As New circularBuffer(Of Int16)(10)
        x.addRange(New Int16() {1, 4, 9, 16, 25, 36})
        ' With both steps set to 0, Derivar(x, 5) still returns the step-2 difference 36 − 16 =
        ' 20, and derivadaDeltaPuntos2 reads 4 afterwards.
        f.derivadaDeltaPuntos = 0
        f.derivadaDeltaPuntos2 = 0
        Assert.Equal(20.0F, f.Derivar(x, 5))
        Assert.Equal(4, CInt(f.derivadaDeltaPuntos2))
        ' A step of 3 gives 36 − 9 = 27.
        f.derivadaDeltaPuntos = 3
        Assert.Equal(27.0F, f.Derivar(x, 5))
    End Sub

End Class
