' Maps a ring buffer of points into drawing coordinates and reads its contents back out oldest
' first. escalar walks the stored samples by index, places each one inside output_rect according
' to the horizontal and vertical modes, and appends the results to a second buffer. Through
' lastPoint, successive calls can continue one trace. addItem_MaxMin and reset_MaxMin keep running
' per-axis extremes in _min and _max, with the pair from before the last reset kept in _minPrev
' and _maxPrev. The two toArray functions unwrap the ring from its oldest slot into flat arrays.
Imports System.Windows
Public Class circularBuffer_point
    Inherits circularBuffer(Of Point)
#Region "constructores"
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal tamaño As UInt32)
        MyBase.New(tamaño)
    End Sub

#End Region

#Region "métodos públicos"
    ''' <summary>
    ''' Produces one output point per sample until x passes the right edge, stepping x by escalaX
    ''' and deriving y from each sample's Y. RESTART is returned only in FIXED_RESTART when the edge
    ''' is reached, and OK otherwise. updated_output_rect is always written back, but lastPoint only
    ''' when fromPreviousPoint is set.
    ''' </summary>
    Public Function escalar(ByVal input_rect As Rect, _
                        ByVal output_rect As Rect, _
                        ByVal dpmmX As Single, _
                        ByVal inputPpmm As Single, _
                        ByRef puntos As circularBuffer_point, _
                        Optional ByRef updated_output_rect As Rect = Nothing, _
                        Optional ByVal modoHorizontal As modosHorizontal = modosHorizontal.AUTOSIZE, _
                        Optional ByVal modoVertical As modosVertical = modosVertical.AUTOSIZE, _
                        Optional ByVal forceIntoRegion As Boolean = False, _
                        Optional ByVal fromPreviousPoint As Boolean = False, _
                        Optional ByRef lastPoint As Point = Nothing _
                        ) As informacion_dibujarCurva


        Dim resultado As informacion_dibujarCurva = informacion_dibujarCurva.OK

        puntos.clear()

        ' el puntero efectivamente será puesto en los valores correctos después

        Dim k As Integer, x As Single, y As Single

        Dim ri_height As Single = input_rect.Height
        Dim ri_Delta_longitud As Single
        ' In AUTOSIZE and FIXED, a Y equal to input_rect.Top lands on the bottom row (top + Height
        ' - 1) and larger values rise. FIXED_CENTERED instead puts input_rect.Top at mid-height.
        Dim ro_height As Single = output_rect.Height - 1
        Dim ro_width As Single
        Dim escalaX As Single, escalaY As Single, left_pbox As Single, top_pbox As Single
        Dim bottom As Single, minX As Single, top As Single, maxX As Single
        left_pbox = output_rect.X
        top_pbox = output_rect.Y
        top = output_rect.Top
        bottom = output_rect.Bottom

        Select Case modoVertical
            Case modosVertical.FIXED_CENTERED
                top_pbox = top_pbox + output_rect.Height / 2
        End Select

        'escala horizontal, ajustada
        Select Case modoHorizontal
            Case modosHorizontal.AUTOSIZE

                ri_Delta_longitud = input_rect.Width
                ro_width = output_rect.Width - 1
            Case modosHorizontal.FIXED
                ri_Delta_longitud = input_rect.Width

                ro_width = ri_Delta_longitud * (dpmmX / inputPpmm)
            Case modosHorizontal.FIXED_MOVING
                ri_Delta_longitud = input_rect.Width

                ro_width = ri_Delta_longitud * (dpmmX / inputPpmm)
            Case modosHorizontal.FIXED_RESTART
                ri_Delta_longitud = output_rect.Width / dpmmX * inputPpmm
                ro_width = ri_Delta_longitud * (dpmmX / inputPpmm)
        End Select

        ' x advances by escalaX once per sample, so only the first sample's X is ever read. In the
        ' FIXED modes escalaX works out to dpmmX / inputPpmm whatever the widths: dpmmX 4 and
        ' inputPpmm 2 give 2 pixels per sample. AUTOSIZE spreads input_rect.Width over Width - 1
        ' pixels.
        escalaX = ro_width / ri_Delta_longitud
        escalaY = ro_height / ri_height

        minX = output_rect.Right
        maxX = output_rect.Left

        If fromPreviousPoint Then


            ' A lastPoint of (0,0) means there is no earlier segment to join, so drawing starts at
            ' the left edge with no seed point.
            If lastPoint.X = 0 And lastPoint.Y = 0 Then
                x = output_rect.X
            Else
                ' si no, se usa último punto anterior. 
                x = left_pbox + lastPoint.X
                ' lastPoint.X is stored relative to left_pbox, so the seed reproduces where the
                ' previous call ended and the new samples continue one step to its right.
                puntos.addItem_MaxMin(New Point(x, lastPoint.Y))

                minX = x
                maxX = x
            End If

            x += escalaX


        Else

            x = left_pbox + (Me(0).X - input_rect.Left) * escalaX
            If input_rect.Height = 0 Then

                ' A zero-height input range would make escalaY non-finite, so every sample is
                ' drawn on a flat line at mid-height.
                y = top_pbox + ro_height - ro_height / 2
            Else
                Select Case modoVertical

                    Case modosVertical.FIXED_CENTERED
                        y = top_pbox - (Me(0).Y - input_rect.Top) * escalaY
                    Case modosVertical.AUTOSIZE, modosVertical.FIXED
                        y = top_pbox + ro_height - (Me(0).Y - input_rect.Top) * escalaY
                End Select
            End If

        End If

        ' The first sample's y is computed here because the fromPreviousPoint path above sets only
        ' x.
        If input_rect.Height = 0 Then

            y = top_pbox + ro_height - ro_height / 2
        Else
            Select Case modoVertical

                Case modosVertical.FIXED_CENTERED
                    y = top_pbox - (Me(0).Y - input_rect.Top) * escalaY
                Case modosVertical.AUTOSIZE, modosVertical.FIXED
                    y = top_pbox + ro_height - (Me(0).Y - input_rect.Top) * escalaY
            End Select
        End If

        ' With all x inside output_rect, minX ends as the smallest x drawn and maxX as the
        ' largest. updated_output_rect therefore covers only the columns touched.
        If x < minX Then
            minX = x
        End If
        If x > maxX Then
            maxX = x
        End If


        ' Clamping uses output_rect.Top and Bottom. Bottom is Y + Height, one row beyond the
        ' lowest row the scaling reaches.
        If forceIntoRegion Then
            If y < top Then
                y = top
            End If
            If y > bottom Then
                y = bottom
            End If
        End If

        puntos.addItem_MaxMin(New Point(x, y))


        For k = 1 To count - 1

            x += escalaX

            ' On reaching the right edge, AUTOSIZE and FIXED_MOVING just stop, and FIXED_RESTART
            ' stops and reports RESTART. FIXED matches no case, so its points continue past the
            ' edge.
            If (x >= output_rect.Right) Then
                Select Case modoHorizontal
                    Case modosHorizontal.AUTOSIZE, modosHorizontal.FIXED_MOVING
                        Exit For
                    Case modosHorizontal.FIXED_RESTART
                        'indicar caso de reinicio, "Restart"
                        resultado = informacion_dibujarCurva.RESTART
                        Exit For
                End Select
            End If

            If input_rect.Height = 0 Then

                y = top_pbox + ro_height - ro_height / 2
            Else
                Select Case modoVertical
                    Case modosVertical.FIXED_CENTERED
                        y = top_pbox - (Me(k).Y - input_rect.Top) * escalaY
                    Case modosVertical.AUTOSIZE, modosVertical.FIXED
                        y = top_pbox + ro_height - (Me(k).Y - input_rect.Top) * escalaY
                End Select
            End If

            If x < minX Then
                minX = x
            End If
            If x > maxX Then
                maxX = x
            End If

            If forceIntoRegion Then
                If y < top Then
                    y = top
                End If
                If y > bottom Then
                    y = bottom
                End If
            End If
            ' Consecutive identical positions are dropped. puntos always holds the point added
            ' before the loop, so the last-item lookup has something to read.
            If Not (x = puntos(puntos.count - 1).X And y = puntos(puntos.count - 1).Y) Then

                puntos.addItem_MaxMin(New Point(x, y))
            End If

        Next

        ' The width covers only the columns drawn in this call, while Y and Height always span the
        ' full output height.
        updated_output_rect.X = minX
        updated_output_rect.Y = top
        updated_output_rect.Width = maxX - minX
        updated_output_rect.Height = bottom - top

        If fromPreviousPoint Then
            ' If the trace hit the right edge, lastPoint goes back to (0,0) so the next call
            ' restarts at the left. Otherwise the end is saved: with left 10 and a final x of 60,
            ' X = 50 is stored, and the next call turns it back into 60.
            If x >= output_rect.Right Then
                lastPoint.X = 0
                lastPoint.Y = 0
            Else
                lastPoint.X = x - left_pbox
                lastPoint.Y = y
            End If

        End If


        Return resultado

    End Function

    ''' <summary>
    ''' X and Y extremes are tracked separately, so _max and _min can mix coordinates of different
    ''' points. This relies on reset_MaxMin having loaded the sentinels first.
    ''' </summary>
    Public Overrides Sub addItem_MaxMin(ByVal valor As Point)
        add(valor)
        If valor.X > _max.X Then _max.X = valor.X
        If valor.X < _min.X Then _min.X = valor.X
        If valor.Y > _max.Y Then _max.Y = valor.Y
        If valor.Y < _min.Y Then _min.Y = valor.Y
    End Sub

    ''' <summary>
    ''' The current extremes become the previous pair, then sentinels make the next addItem_MaxMin
    ''' overwrite both. With resetPreviousAlso, the previous pair is reset too.
    ''' </summary>
    Public Overrides Sub reset_MaxMin(Optional resetPreviousAlso As Boolean = False)
        _minPrev = _min
        _maxPrev = _max
        _max.X = Single.MinValue
        _min.X = Single.MaxValue
        _max.Y = Single.MinValue
        _min.Y = Single.MaxValue

        If resetPreviousAlso Then
            _maxPrev = _max
            _minPrev = _min
        End If

    End Sub

    ''' <summary>
    ''' primero is the oldest slot, _count positions behind _index with wrap-around. Example: _size
    ''' 8, _index 2 and _count 5 give primero 5, so slots 5-7 fill results 0-2 and slots 0-1 fill
    ''' 3-4. An empty buffer returns a zero-length array.
    ''' </summary>
    Public Function toArray_pointf() As System.Drawing.PointF()
        Dim resultado(_count - 1) As System.Drawing.PointF

        If _count = 0 Then
            Return resultado
        End If
        'buscar el menor valor de tiempo...
        Dim primero As Integer = _index

        primero -= _count

        If primero < 0 Then
            primero += _size
        End If

        If primero >= _size Then primero -= _size

        If primero + _count >= _size Then
            For i As Integer = primero To _size - 1

                resultado(i - primero) = New System.Drawing.PointF(buffer(i).X, buffer(i).Y)
            Next

            For i As Integer = 0 To _count - _size + primero - 1

                resultado(i + _size - primero) = New System.Drawing.PointF(buffer(i).X, buffer(i).Y)

            Next
        Else
            For i As Integer = primero To _count + primero - 1

                resultado(i - primero) = New System.Drawing.PointF(buffer(i).X, buffer(i).Y)

            Next
        End If

        Return resultado

    End Function
    ''' <summary>
    ''' Uses the same oldest-first unwrapping as toArray_pointf, but interleaves X0, Y0, X1, Y1 into
    ''' an array twice _count long. Each coordinate becomes an Integer through VB's rounding
    ''' narrowing conversion.
    ''' </summary>
    Public Function toArray_int() As Integer()
        Dim resultado(_count * 2 - 1) As Integer

        If _count = 0 Then
            Return resultado
        End If
        'buscar el menor valor de tiempo...
        Dim primero As Integer = _index

        primero -= _count

        If primero < 0 Then
            primero += _size
        End If

        If primero >= _size Then primero -= _size

        If primero + _count >= _size Then
            For i As Integer = primero To _size - 1

                resultado((i - primero) * 2) = buffer(i).X
                resultado((i - primero) * 2 + 1) = buffer(i).Y
            Next

            For i As Integer = 0 To _count - _size + primero - 1

                resultado((i + _size - primero) * 2) = buffer(i).X
                resultado((i + _size - primero) * 2 + 1) = buffer(i).Y

            Next
        Else
            For i As Integer = primero To _count + primero - 1

                resultado((i - primero) * 2) = buffer(i).X
                resultado((i - primero) * 2 + 1) = buffer(i).Y
            Next
        End If

        Return resultado

    End Function
#End Region


End Class
