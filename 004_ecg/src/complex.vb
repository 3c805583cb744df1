''' <summary>
''' Keeps the list of detected heartbeat complexes for one recording. Each complex is located by the
''' sample indices of its Q, R, S and J points and its P wave. Add_IndexOf_R appends one entry per
''' detected R and links it to the previous entry in both directions. The point setters use those
''' links to clamp each mark between the neighbouring complexes' R points. samplingFrequency must be
''' set before entries are added, because beats per minute are computed from it.
''' </summary>
Public Class complex
    Public Const MAX_QRS_WIDTH_MS As Integer = (50 + 50)
    Public Const MIN_RR_DISTANCE_MS As Integer = 200

    ''' <summary>
    ''' One complex in a doubly linked chain. A mark of 0 counts as not set, and the ordering checks
    ''' in the setters below skip it.
    ''' </summary>
    Public Class ecg_measurements_data
        Public R_R_distance_points As Integer
        Public BPM As Integer
        Public previous_complex As ecg_measurements_data = Nothing
        Public next_complex As ecg_measurements_data = Nothing

        Private _point_R As Integer = 0
        Private _point_Q As Integer = 0
        Private _point_S As Integer = 0
        Private _point_J As Integer = 0
        Private _point_P_onset As Integer = 0
        Private _point_P_offset As Integer = 0

        Public Property point_R As Integer
            Get
                Return _point_R
            End Get
            Set(ByVal value As Integer)
                ' Clamps R to lie strictly between Q and S, and the S check runs last, so S wins
                ' if both apply. Example: with Q at 10 and S at 20, setting 5 stores 11 and
                ' setting 25 stores 19.
                _point_R = value
                If _point_R <= _point_Q And _point_Q > 0 Then
                    _point_R = _point_Q + 1
                End If
                If _point_R >= _point_S And _point_S > 0 Then
                    _point_R = _point_S - 1
                End If
            End Set
        End Property
        Public Property point_Q As Integer
            Get
                Return _point_Q
            End Get
            Set(ByVal value As Integer)
                _point_Q = value
                If Not previous_complex Is Nothing Then
                    ' Q may not fall on or before the previous complex's R. A clash with this
                    ' complex's own R is checked afterwards and takes precedence.
                    If _point_Q <= previous_complex._point_R And previous_complex._point_R > 0 Then
                        _point_Q = previous_complex._point_R + 1
                    End If
                End If
                If _point_Q >= _point_R And _point_R > 0 Then
                    _point_Q = _point_R - 1
                End If
            End Set
        End Property
        Public Property point_S As Integer
            Get
                Return _point_S
            End Get
            Set(ByVal value As Integer)
                _point_S = value
                If _point_S <= _point_R And _point_R > 0 Then
                    _point_S = _point_R + 1
                End If
                If _point_S >= _point_J And _point_J > 0 Then
                    _point_S = _point_J - 1
                End If
            End Set
        End Property
        Public Property point_J As Integer
            Get
                Return _point_J
            End Get
            Set(ByVal value As Integer)
                _point_J = value
                If _point_J <= _point_S And _point_S > 0 Then
                    _point_J = _point_S + 1
                End If
                If Not next_complex Is Nothing Then
                    ' J stops one sample before the next complex's R, so this beat's marks do not
                    ' reach into the following one.
                    If _point_J >= next_complex._point_R And next_complex._point_R > 0 Then
                        _point_J = next_complex._point_R - 1
                    End If
                End If
            End Set
        End Property
        Public Property point_P_onset As Integer
            Get
                Return _point_P_onset
            End Get
            Set(ByVal value As Integer)
                _point_P_onset = value
            End Set
        End Property
        Public Property point_P_offset As Integer
            Get
                Return _point_P_offset
            End Get
            Set(ByVal value As Integer)
                _point_P_offset = value
            End Set
        End Property
    End Class
    Public data As New List(Of ecg_measurements_data)

    Private _samplingFrequency As Integer

    Public Sub New(ByVal samplingFreq As Integer)
        my_new(samplingFreq)
    End Sub
    Private Sub my_new(ByVal samplingFreq As Integer)
        Clear()
        samplingFrequency = samplingFreq
    End Sub
    Public Sub Add_IndexOf_R(ByVal index As Integer, ByVal r_r_distance As Integer)
        ' R is set before the entry is linked and while Q and S are still 0, so the clamps in
        ' point_R leave the index as given.
        Dim new_entry As New ecg_measurements_data
        ' Calculamos la distancia respecto del último complejo
        new_entry.point_R = index     ' punto de referencia del QRS actual

        ' BPM is filled only from the third entry on, and the first two keep R_R_distance_points
        ' and BPM at 0. Example: at 500 Hz a distance of 350 samples gives 30000 / 350 = 85.7,
        ' stored as 86. A distance of 0 gives an infinite Single, and the conversion to Integer
        ' then throws OverflowException.
        If data.Count > 1 Then
            new_entry.R_R_distance_points = r_r_distance
            Dim bpm As Single = (60 * samplingFrequency) / new_entry.R_R_distance_points
            new_entry.BPM = bpm
        End If
        ' Links the entries both ways, so point_Q and point_J of either entry can see the
        ' neighbouring R.
        If data.Count > 0 Then
            new_entry.previous_complex = data.Last
            data.Last.next_complex = new_entry
        End If
        data.Add(new_entry)
    End Sub
    Public Sub Clear()
        data.Clear()
    End Sub
    Public Property samplingFrequency As Integer
        Get
            Return _samplingFrequency
        End Get
        Set(ByVal value As Integer)
            _samplingFrequency = value
        End Set
    End Property
End Class
