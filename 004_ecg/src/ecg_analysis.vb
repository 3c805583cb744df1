''' <summary>
''' Keeps fixed-capacity circular buffers for the raw analysis channel and for derived channels,
''' runs per-lead filter chains over incoming samples, detects R peaks with an adaptive-threshold
''' state machine, and places Q, S, J and P points around a known R index. The constructor builds
''' every channel buffer and one complex per base lead. The filter lists must be filled through the
''' agrega methods before any genera or busca_punto_PK call, because those index the first and last
''' stage unconditionally. busca_punto_PK reads the output of the last Pan-Tompkins stage, so
''' genera_pan_tompkins must run first for the same sample. In offline mode, detections collect in
''' PK_single_lead and are then aligned across leads by multilead_PK_selection; the point searches
''' need point_R, and for J also point_S, already set.
''' </summary>
Public Class ecg_analysis

    ''' <summary>
    ''' Each value's derivation equals its key. Add, Item and the genera methods index this
    ''' dictionary directly, so a key that is absent throws rather than being created.
    ''' </summary>
    Public channels As Dictionary(Of ecg_derivation.ecg_derivations, ecg_data(Of Double).channel) = New Dictionary(Of ecg_derivation.ecg_derivations, ecg_data(Of Double).channel)

    ''' <summary>
    ''' Each list entry is one stage of a chain, applied in list order. It holds a separate clone of
    ''' the filter for each of the twelve leads, so leads never share filter state.
    ''' </summary>
    Public filtros_pan_tompkins As New List(Of filtroCanales_str)
    Public filtros_derivada As New List(Of filtroCanales_str)
    Public filtros_lynn_derivada As New List(Of filtroCanales_str)

    ''' <summary>
    ''' Only the twelve base leads get a complex. busca_punto_PK writes R indices here in offline
    ''' mode.
    ''' </summary>
    Public complexes As Dictionary(Of ecg_derivation.ecg_derivations, complex) = New Dictionary(Of ecg_derivation.ecg_derivations, complex)

    Public Sub New(ecg_samplingFrequency As Integer, tamaño As Integer)
        my_new(ecg_samplingFrequency, tamaño)
    End Sub

    Private Sub my_new(ecg_samplingFrequency As Integer, tamaño As Integer)
        ' The dictionary is rebuilt from scratch, so the key set below is exactly what the rest of
        ' the class can address; the genera methods build keys by adding a lead value to a base
        ' member, and each sum must land on one of these.
        channels.Clear()
        channels.Add(ecg_derivation.ecg_derivations.ANALYSYS_BEGIN, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.ANALYSYS_BEGIN})
        channels.Add(ecg_derivation.ecg_derivations.PAN_TOMPKINS_II, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.PAN_TOMPKINS_II})
        channels.Add(ecg_derivation.ecg_derivations.PAN_TOMPKINS_III, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.PAN_TOMPKINS_III})
        channels.Add(ecg_derivation.ecg_derivations.PAN_TOMPKINS_aVR, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.PAN_TOMPKINS_aVR})
        channels.Add(ecg_derivation.ecg_derivations.PAN_TOMPKINS_aVL, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.PAN_TOMPKINS_aVL})
        channels.Add(ecg_derivation.ecg_derivations.PAN_TOMPKINS_aVF, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.PAN_TOMPKINS_aVF})
        channels.Add(ecg_derivation.ecg_derivations.PAN_TOMPKINS_V1, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.PAN_TOMPKINS_V1})
        channels.Add(ecg_derivation.ecg_derivations.PAN_TOMPKINS_V2, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.PAN_TOMPKINS_V2})
        channels.Add(ecg_derivation.ecg_derivations.PAN_TOMPKINS_V3, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.PAN_TOMPKINS_V3})
        channels.Add(ecg_derivation.ecg_derivations.PAN_TOMPKINS_V4, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.PAN_TOMPKINS_V4})
        channels.Add(ecg_derivation.ecg_derivations.PAN_TOMPKINS_V5, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.PAN_TOMPKINS_V5})
        channels.Add(ecg_derivation.ecg_derivations.PAN_TOMPKINS_V6, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.PAN_TOMPKINS_V6})
        channels.Add(ecg_derivation.ecg_derivations.DERIVADA, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.DERIVADA})
        channels.Add(ecg_derivation.ecg_derivations.DERIVADA_II, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.DERIVADA_II})
        channels.Add(ecg_derivation.ecg_derivations.DERIVADA_III, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.DERIVADA_III})
        channels.Add(ecg_derivation.ecg_derivations.DERIVADA_aVR, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.DERIVADA_aVR})
        channels.Add(ecg_derivation.ecg_derivations.DERIVADA_aVL, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.DERIVADA_aVL})
        channels.Add(ecg_derivation.ecg_derivations.DERIVADA_aVF, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.DERIVADA_aVF})
        channels.Add(ecg_derivation.ecg_derivations.DERIVADA_V1, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.DERIVADA_V1})
        channels.Add(ecg_derivation.ecg_derivations.DERIVADA_V2, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.DERIVADA_V2})
        channels.Add(ecg_derivation.ecg_derivations.DERIVADA_V3, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.DERIVADA_V3})
        channels.Add(ecg_derivation.ecg_derivations.DERIVADA_V4, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.DERIVADA_V4})
        channels.Add(ecg_derivation.ecg_derivations.DERIVADA_V5, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.DERIVADA_V5})
        channels.Add(ecg_derivation.ecg_derivations.DERIVADA_V6, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.DERIVADA_V6})
        channels.Add(ecg_derivation.ecg_derivations.LYNN_DERIVADA, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.LYNN_DERIVADA})
        channels.Add(ecg_derivation.ecg_derivations.LYNN_DERIVADA_II, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.LYNN_DERIVADA_II})
        channels.Add(ecg_derivation.ecg_derivations.LYNN_DERIVADA_III, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.LYNN_DERIVADA_III})
        channels.Add(ecg_derivation.ecg_derivations.LYNN_DERIVADA_aVR, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.LYNN_DERIVADA_aVR})
        channels.Add(ecg_derivation.ecg_derivations.LYNN_DERIVADA_aVL, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.LYNN_DERIVADA_aVL})
        channels.Add(ecg_derivation.ecg_derivations.LYNN_DERIVADA_aVF, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.LYNN_DERIVADA_aVF})
        channels.Add(ecg_derivation.ecg_derivations.LYNN_DERIVADA_V1, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.LYNN_DERIVADA_V1})
        channels.Add(ecg_derivation.ecg_derivations.LYNN_DERIVADA_V2, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.LYNN_DERIVADA_V2})
        channels.Add(ecg_derivation.ecg_derivations.LYNN_DERIVADA_V3, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.LYNN_DERIVADA_V3})
        channels.Add(ecg_derivation.ecg_derivations.LYNN_DERIVADA_V4, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.LYNN_DERIVADA_V4})
        channels.Add(ecg_derivation.ecg_derivations.LYNN_DERIVADA_V5, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.LYNN_DERIVADA_V5})
        channels.Add(ecg_derivation.ecg_derivations.LYNN_DERIVADA_V6, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.LYNN_DERIVADA_V6})
        channels.Add(ecg_derivation.ecg_derivations.DEBUG_R_SIGNALING, New ecg_data(Of Double).channel With {.derivation = ecg_derivation.ecg_derivations.DEBUG_R_SIGNALING})

        ' Every channel gets the same capacity tamaño, so Item can read one index across all
        ' channels.
        For Each tmp In channels.Values
            tmp.data = New circularBuffer.circularBuffer(Of Double)(tamaño)
        Next

        With complexes
            .Clear()
            .Add(ecg_derivation.ecg_derivations.I, New complex(ecg_samplingFrequency))
            .Add(ecg_derivation.ecg_derivations.II, New complex(ecg_samplingFrequency))
            .Add(ecg_derivation.ecg_derivations.III, New complex(ecg_samplingFrequency))
            .Add(ecg_derivation.ecg_derivations.aVR, New complex(ecg_samplingFrequency))
            .Add(ecg_derivation.ecg_derivations.aVL, New complex(ecg_samplingFrequency))
            .Add(ecg_derivation.ecg_derivations.aVF, New complex(ecg_samplingFrequency))
            .Add(ecg_derivation.ecg_derivations.V1, New complex(ecg_samplingFrequency))
            .Add(ecg_derivation.ecg_derivations.V2, New complex(ecg_samplingFrequency))
            .Add(ecg_derivation.ecg_derivations.V3, New complex(ecg_samplingFrequency))
            .Add(ecg_derivation.ecg_derivations.V4, New complex(ecg_samplingFrequency))
            .Add(ecg_derivation.ecg_derivations.V5, New complex(ecg_samplingFrequency))
            .Add(ecg_derivation.ecg_derivations.V6, New complex(ecg_samplingFrequency))
        End With
        ' Assigned after the complexes exist, so the property setter pushes the frequency into
        ' each of them. Until this line _samplingFrequency is 0.
        samplingFrequency = ecg_samplingFrequency

    End Sub

    ''' <summary>
    ''' Empties the sample data and filter state but keeps the configured filter stages.
    ''' PK_multi_lead is left as it is here; pk_clear clears both detection stores.
    ''' </summary>
    Public Sub Clear()

        For Each chnl In channels
            chnl.Value.data.clear()
        Next

        PK_single_lead.Clear()

        For Each chnl In complexes
            chnl.Value.data.Clear()
        Next

        ' Entries holding Nothing are skipped, so a stage whose filter is missing for a lead does
        ' not stop the reset.
        For Each fil In filtros_pan_tompkins
            For Each ch In fil.filters.Values
                If Not ch Is Nothing Then ch.clear()
            Next
        Next

        For Each fil In filtros_lynn_derivada
            For Each ch In fil.filters.Values
                If Not ch Is Nothing Then ch.clear()
            Next
        Next

        For Each fil In filtros_derivada
            For Each ch In fil.filters.Values
                If Not ch Is Nothing Then ch.clear()
            Next
        Next

    End Sub

    ''' <summary>
    ''' Removes the stages themselves. The genera methods and busca_punto_PK read .Item(0) and
    ''' .Last, so stages must be added again before processing resumes.
    ''' </summary>
    Public Sub reseteaFiltros()
        filtros_pan_tompkins.Clear()
        filtros_derivada.Clear()
        filtros_lynn_derivada.Clear()
    End Sub

    ''' <summary>
    ''' Each filter in the array becomes one further stage appended to the chain; its twelve clones
    ''' start from the state of the filter passed in.
    ''' </summary>
    Public Sub agregaFiltros_pan_tompkins(filters As circularBuffer.filter())
        For Each flt In filters
            Dim tmp As New filtroCanales_str
            tmp.filters(ecg_derivation.ecg_derivations.I) = flt.clone
            tmp.filters(ecg_derivation.ecg_derivations.II) = flt.clone
            tmp.filters(ecg_derivation.ecg_derivations.III) = flt.clone
            tmp.filters(ecg_derivation.ecg_derivations.aVR) = flt.clone
            tmp.filters(ecg_derivation.ecg_derivations.aVL) = flt.clone
            tmp.filters(ecg_derivation.ecg_derivations.aVF) = flt.clone
            tmp.filters(ecg_derivation.ecg_derivations.V1) = flt.clone
            tmp.filters(ecg_derivation.ecg_derivations.V2) = flt.clone
            tmp.filters(ecg_derivation.ecg_derivations.V3) = flt.clone
            tmp.filters(ecg_derivation.ecg_derivations.V4) = flt.clone
            tmp.filters(ecg_derivation.ecg_derivations.V5) = flt.clone
            tmp.filters(ecg_derivation.ecg_derivations.V6) = flt.clone
            filtros_pan_tompkins.Add(tmp)
        Next
    End Sub

    ''' <summary>
    ''' Same per-lead cloning as agregaFiltros_pan_tompkins, feeding the chain used by
    ''' genera_lynn_derivada.
    ''' </summary>
    Public Sub agregaFiltro_lynn_derivada(filters As circularBuffer.filter())
        For Each flt In filters
            Dim tmp As New filtroCanales_str
            tmp.filters(ecg_derivation.ecg_derivations.I) = flt.clone
            tmp.filters(ecg_derivation.ecg_derivations.II) = flt.clone
            tmp.filters(ecg_derivation.ecg_derivations.III) = flt.clone
            tmp.filters(ecg_derivation.ecg_derivations.aVR) = flt.clone
            tmp.filters(ecg_derivation.ecg_derivations.aVL) = flt.clone
            tmp.filters(ecg_derivation.ecg_derivations.aVF) = flt.clone
            tmp.filters(ecg_derivation.ecg_derivations.V1) = flt.clone
            tmp.filters(ecg_derivation.ecg_derivations.V2) = flt.clone
            tmp.filters(ecg_derivation.ecg_derivations.V3) = flt.clone
            tmp.filters(ecg_derivation.ecg_derivations.V4) = flt.clone
            tmp.filters(ecg_derivation.ecg_derivations.V5) = flt.clone
            tmp.filters(ecg_derivation.ecg_derivations.V6) = flt.clone
            filtros_lynn_derivada.Add(tmp)
        Next
    End Sub

    ''' <summary>
    ''' Same per-lead cloning, feeding the chain used by genera_derivada.
    ''' </summary>
    Public Sub agregaFiltro_derivada(filters As circularBuffer.filter())
        For Each flt In filters
            Dim tmp As New filtroCanales_str
            tmp.filters(ecg_derivation.ecg_derivations.I) = flt.clone
            tmp.filters(ecg_derivation.ecg_derivations.II) = flt.clone
            tmp.filters(ecg_derivation.ecg_derivations.III) = flt.clone
            tmp.filters(ecg_derivation.ecg_derivations.aVR) = flt.clone
            tmp.filters(ecg_derivation.ecg_derivations.aVL) = flt.clone
            tmp.filters(ecg_derivation.ecg_derivations.aVF) = flt.clone
            tmp.filters(ecg_derivation.ecg_derivations.V1) = flt.clone
            tmp.filters(ecg_derivation.ecg_derivations.V2) = flt.clone
            tmp.filters(ecg_derivation.ecg_derivations.V3) = flt.clone
            tmp.filters(ecg_derivation.ecg_derivations.V4) = flt.clone
            tmp.filters(ecg_derivation.ecg_derivations.V5) = flt.clone
            tmp.filters(ecg_derivation.ecg_derivations.V6) = flt.clone
            filtros_derivada.Add(tmp)
        Next
    End Sub

    ''' <summary>
    ''' Writes one sample per channel present in the point. Every key of p must exist in channels;
    ''' channels absent from p receive nothing and fall out of step with the others.
    ''' </summary>
    Public Sub Add(p As strECGPoint(Of Double))
        Dim chnl() As ecg_derivation.ecg_derivations = p.channels.Keys.ToArray
        For Each key In chnl
            channels(key).data.add(p.channels(key))
        Next
    End Sub

    Default Public Property Item(i As Integer) As strECGPoint(Of Double)
        Get
            ' The set of channels read is whatever a fresh strECGPoint contains, not the full
            ' channels dictionary.
            Dim tmp As New strECGPoint(Of Double)
            Dim chnl() As ecg_derivation.ecg_derivations = tmp.channels.Keys.ToArray
            For Each key In chnl
                tmp.channels(key) = channels(key).data.item(i)
            Next
            Item = tmp
        End Get
        Set(value As strECGPoint(Of Double))
            ' Only the keys carried by value are overwritten at index i; other channels keep their
            ' sample.
            Dim chnl() As ecg_derivation.ecg_derivations = value.channels.Keys.ToArray
            For Each key In chnl
                channels(key).data.item(i) = value.channels(key)
            Next
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing both when the key is absent, since the lookup exception is swallowed, and
    ''' when the stored channel is Nothing.
    ''' </summary>
    Public Function getData(canal As ecg_derivation.ecg_derivations) As circularBuffer.circularBuffer(Of Double)
        Try
            Dim tmp = channels(canal)
            If Not tmp Is Nothing Then Return tmp.data
        Catch ex As Exception

        End Try
        getData = Nothing
    End Function

    Private _samplingFrequency As Int32
    Public Property samplingFrequency As Int32
        Get
            samplingFrequency = _samplingFrequency
        End Get
        Set(value As Int32)
            ' The value is copied into every complex so their timing math uses the same rate as
            ' this class.
            _samplingFrequency = value
            For Each variable In complexes
                variable.Value.samplingFrequency = value
            Next
        End Set
    End Property

    ''' <summary>
    ''' Feeds the sample at lastIndex of input through the Pan-Tompkins chain of one lead and
    ''' appends the final stage's output to that lead's Pan-Tompkins channel. Each stage keeps its
    ''' own output buffer (salida), which the next stage reads.
    ''' </summary>
    Protected Friend Sub genera_pan_tompkins(derivacion As ecg_derivation.ecg_derivations, input As circularBuffer.circularBuffer(Of Double), puntosZonaInestable As Single, online As Boolean, Optional lastIndex As Integer = -1)

        ' With the default of -1 the newest sample of input is processed.
        If lastIndex = -1 Then lastIndex = input.count - 1

        With filtros_pan_tompkins
            Dim tmp As Single

            'genera PAN TOMPKINS
            tmp = .Item(0).filters(derivacion).execute(input, lastIndex)

            ' Stage i reads stage i-1's output at the same lastIndex, so all stages must advance
            ' together for the indices to stay aligned; tmp ends as the last stage's value.
            For i = 1 To .Count - 1
                tmp = .Item(i).filters(derivacion).execute(.Item(i - 1).filters(derivacion).salida, lastIndex)
            Next

            ' Output is appended only after the last stage has produced more than
            ' puntosZonaInestable samples, so the filters' start-up transient never reaches the
            ' channel.
            If .Last.filters(derivacion).salida.count > puntosZonaInestable Then

                ' On the first append the channel is padded with zeros for i = 0 through
                ' puntosZonaInestable - 4. With puntosZonaInestable = 10 that is 7 zeros, so the
                ' first real value lands at index 7.
                If channels(ecg_derivation.ecg_derivations.PAN_TOMPKINS + derivacion).data.count = 0 Then
                    For i = 0 To puntosZonaInestable - 4
                        channels(ecg_derivation.ecg_derivations.PAN_TOMPKINS + derivacion).data.add(0)
                    Next
                End If
                channels(ecg_derivation.ecg_derivations.PAN_TOMPKINS + derivacion).data.add(tmp)
            End If

        End With
    End Sub

    ''' <summary>
    ''' Same scheme as genera_pan_tompkins, using the Lynn derivative chain and its channel family.
    ''' </summary>
    Protected Friend Sub genera_lynn_derivada(derivacion As ecg_derivation.ecg_derivations, input As circularBuffer.circularBuffer(Of Double), puntosZonaInestable As Single, online As Boolean, Optional lastIndex As Integer = -1)

        If lastIndex = -1 Then lastIndex = input.count - 1
        With filtros_lynn_derivada
            Dim tmp As Single

            tmp = .Item(0).filters(derivacion).execute(input, lastIndex)

            For i = 1 To .Count - 1
                tmp = .Item(i).filters(derivacion).execute(.Item(i - 1).filters(derivacion).salida, lastIndex)
            Next

            If .Last.filters(derivacion).salida.count > puntosZonaInestable Then

                ' Same zero padding as the Pan-Tompkins channel, so both families start writing at
                ' the same index.
                If channels(ecg_derivation.ecg_derivations.LYNN_DERIVADA + derivacion).data.count = 0 Then
                    For i = 0 To puntosZonaInestable - 4
                        channels(ecg_derivation.ecg_derivations.LYNN_DERIVADA + derivacion).data.add(0)
                    Next
                End If
                channels(ecg_derivation.ecg_derivations.LYNN_DERIVADA + derivacion).data.add(tmp)
            End If

        End With
    End Sub


    ''' <summary>
    ''' Same scheme as genera_pan_tompkins, using the derivative chain and its channel family.
    ''' </summary>
    Protected Friend Sub genera_derivada(derivacion As ecg_derivation.ecg_derivations, input As circularBuffer.circularBuffer(Of Double), puntosZonaInestable As Single, online As Boolean, Optional lastIndex As Integer = -1)

        If lastIndex = -1 Then lastIndex = input.count - 1
        With filtros_derivada
            Dim tmp As Single

            tmp = .Item(0).filters(derivacion).execute(input, lastIndex)

            For i = 1 To .Count - 1
                tmp = .Item(i).filters(derivacion).execute(.Item(i - 1).filters(derivacion).salida, lastIndex)
            Next

            If .Last.filters(derivacion).salida.count > puntosZonaInestable Then

                If channels(ecg_derivation.ecg_derivations.DERIVADA + derivacion).data.count = 0 Then
                    For i = 0 To puntosZonaInestable - 4
                        channels(ecg_derivation.ecg_derivations.DERIVADA + derivacion).data.add(0)
                    Next
                End If
                channels(ecg_derivation.ecg_derivations.DERIVADA + derivacion).data.add(tmp)
            End If

        End With
    End Sub

    ''' <summary>
    ''' For each lead, the R indices found by busca_punto_PK in offline mode, in detection order.
    ''' multilead_PK_selection edits these lists in place.
    ''' </summary>
    Dim PK_single_lead As New Dictionary(Of ecg_derivation.ecg_derivations, List(Of Int32))
    ''' <summary>
    ''' Resets both the per-lead and the aligned detections before a new offline pass.
    ''' </summary>
    Protected Friend Sub pk_clear()
        PK_single_lead.Clear()
        PK_multi_lead.Clear()
    End Sub

    ''' <summary>
    ''' Creates the lead's list on its first detection.
    ''' </summary>
    Private Sub add_PK_single_lead(derivacion As ecg_derivation.ecg_derivations, value As Int32)
        If Not PK_single_lead.Keys.Contains(derivacion) Then PK_single_lead.Add(derivacion, New List(Of Integer))
        PK_single_lead(derivacion).Add(value)
    End Sub

    ''' <summary>
    ''' One dictionary per aligned beat, mapping every lead that has detections to its R index or to
    ''' -1 when that lead had none for the beat.
    ''' </summary>
    Dim PK_multi_lead As New List(Of Dictionary(Of ecg_derivation.ecg_derivations, Int32))
    ''' <summary>
    ''' Aligns the per-lead R lists so that position lat_counter means the same beat in every lead.
    ''' At each position it compares the earliest and latest valid index across leads and either
    ''' records a beat or edits one lead's list and retries the same position. With a 90 ms window
    ''' at 500 Hz (45 samples) and leads A=100, B=102, C=400, C is too late, so -1 is inserted in C;
    ''' the retry records A=100, B=102, C=-1 and C's 400 moves to the next position.
    ''' </summary>
    Protected Friend Sub multilead_PK_selection()
        Dim MinValue As Int32
        Dim MinID As ecg_derivation.ecg_derivations
        Dim MaxValue As Int32
        Dim MaxID As ecg_derivation.ecg_derivations
        PK_multi_lead.Clear()

        Dim lat_counter = 0
        Dim minimo As New List(Of ecg_derivation.ecg_derivations)
        Dim maximo As New List(Of ecg_derivation.ecg_derivations)

        Do
            MinValue = Int32.MaxValue
            MaxValue = Int32.MinValue
            For Each key In PK_single_lead.Keys
                If PK_single_lead(key).Count > lat_counter Then
                    ' Only non-negative entries count, so -1 placeholders never become the
                    ' extremes.
                    If (MinValue > PK_single_lead(key)(lat_counter) Or MinValue = Int32.MaxValue) And PK_single_lead(key)(lat_counter) > -1 Then
                        MinValue = PK_single_lead(key)(lat_counter)
                        MinID = key
                    End If
                    If (MaxValue < PK_single_lead(key)(lat_counter) Or MaxValue = Int32.MinValue) And PK_single_lead(key)(lat_counter) > -1 Then
                        MaxValue = PK_single_lead(key)(lat_counter)
                        MaxID = key
                    End If
                End If
            Next

            ' Stops once no lead has a valid entry at this position.
            If MinValue = Int32.MaxValue Then Exit Do
            For Each key In PK_single_lead.Keys
                ' Leads whose lists are shorter are padded with -1 so every list can be indexed at
                ' lat_counter below.
                If PK_single_lead(key).Count() <= lat_counter Then PK_single_lead(key).Add(-1)
            Next

            minimo.Clear()
            maximo.Clear()

            For Each key In PK_single_lead.Keys
                If PK_single_lead(key)(lat_counter) <> -1 Then
                    ' The window is 90 ms in samples; / is floating-point division, so at 250 Hz
                    ' the limit is 22.5 samples and is not truncated to 0.
                    If Math.Abs(MinValue - PK_single_lead(key)(lat_counter)) <= 90 * samplingFrequency / 1000 Then minimo.Add(key)
                    If Math.Abs(MaxValue - PK_single_lead(key)(lat_counter)) <= 90 * samplingFrequency / 1000 Then
                        maximo.Add(key)
                    End If
                End If
            Next

            ' Equal counts include the usual case where every valid lead lies within the window of
            ' both extremes. Only leads near the minimum are recorded; any other lead gets -1 and
            ' its entry at this position is passed over when lat_counter advances.
            If minimo.Count = maximo.Count Then

                PK_multi_lead.Add(New Dictionary(Of ecg_derivation.ecg_derivations, Int32))

                For Each key In PK_single_lead.Keys
                    If minimo.Contains(key) Then

                        PK_multi_lead.Last.Add(key, PK_single_lead(key)(lat_counter))
                    Else
                        PK_multi_lead.Last.Add(key, -1)

                    End If
                Next
                lat_counter += 1
            Else
                ' More leads cluster near the maximum, so the earliest entry is treated as an
                ' extra detection and removed from its lead; later entries shift down one place.
                If maximo.Count > minimo.Count Then
                    PK_single_lead(MinID).RemoveAt(lat_counter)
                Else
                    ' More leads cluster near the minimum, so the latest lead gets a -1
                    ' placeholder here and its detection moves to the next position.
                    PK_single_lead(MaxID).Insert(lat_counter, -1)
                End If
            End If

        Loop

    End Sub

    ''' <summary>
    ''' Runs one sample of R-peak detection for a lead on the last Pan-Tompkins stage's output.
    ''' Returns True only when a beat is accepted in the steady-state path. The peak index is then
    ''' taken from input between the first threshold crossing and the current sample. Offline,
    ''' detections are stored per lead and in the lead's complex; online, it raises bip_state and
    ''' updates bpm_value instead.
    ''' </summary>
    Protected Friend Function busca_punto_PK(derivacion As ecg_derivation.ecg_derivations, input As circularBuffer.circularBuffer(Of Double), puntosZonaInestable As Single, online As Boolean, ByRef bip_state As Boolean, ByRef bpm_value As Int32, Optional lastIndex As Integer = -1) As Boolean
        ' Static locals persist between calls on the same instance and are shared by all leads, so
        ' calls for different leads must not be interleaved within one detection run.
        Static b_threshold As Single = 200
        Static b_adquisicion_buffer() As Double = {0}
        Static time_without_reading As UInt16 = 0
        Static counter As Int32 = 0
        Static rr_time_window As Int32 = 0
        Static error_identificacion As Int32 = 0
        Static pm3 As Boolean = False
        Static cambio2 As Boolean = False
        Static cambioD As Boolean = False
        Static pmD As Boolean = False
        Static time_at_first_spike As Int32 = 0

        If lastIndex = -1 Then lastIndex = input.count - 1
        ' ventana is two seconds of samples, the span used both for the threshold window and for
        ' the bpm timeout.
        Dim ventana As Int32 = _samplingFrequency * 2
        ' Minimum spacing between accepted beats, in samples; at 500 Hz each millisecond is 0.5
        ' samples.
        Dim ventana2 As Double = samplingFrequency / 1000 * complex.MIN_RR_DISTANCE_MS
        Dim valor_a_revisar As Single = filtros_pan_tompkins.Last.filters(derivacion).salida.item(lastIndex)


        ' The window buffer is reallocated only when the sampling frequency changes its required
        ' length.
        If b_adquisicion_buffer.GetUpperBound(0) <> ventana - 1 Then
            ReDim b_adquisicion_buffer(ventana - 1)
        End If

        ' Nothing happens until the last stage has passed its unstable start-up samples.
        If filtros_pan_tompkins.Last.filters(derivacion).salida.count > puntosZonaInestable Then

            ' Steady-state path: a full two-second window of valid output exists before lastIndex,
            ' so the threshold is recomputed from that window on every sample.
            If lastIndex >= puntosZonaInestable + ventana Then
                filtros_pan_tompkins.Last.filters(derivacion).salida.copyTo(lastIndex + 1 - ventana, b_adquisicion_buffer, 0, ventana)
                ' The adaptive threshold is 35% of the largest output in the two seconds up to
                ' lastIndex, so a peak of 1000 gives 350.
                b_threshold = b_adquisicion_buffer.Max * 0.35

                ' rr_time_window counts down the maximum QRS width from the first crossing. When
                ' it expires, the beat is forced complete by setting pmD even if the second rise
                ' and fall never came.
                If rr_time_window <> 0 Then
                    rr_time_window -= 1
                    If (rr_time_window = 0) Then
                        pm3 = False
                        cambio2 = False
                        cambioD = False
                        pmD = True
                        error_identificacion = 5
                    End If
                End If

                ' State machine: pm3 marks the first rise above the threshold, cambio2 the fall
                ' after it, cambioD a second rise, and pmD a completed beat, set by the second
                ' fall or by the timeout.
                If (valor_a_revisar > b_threshold) Then
                    If (cambio2) Then
                        cambio2 = False
                        cambioD = True
                        rr_time_window = 0
                        error_identificacion = 3
                    Else
                        ' Only a rise with no beat in progress starts one; time_at_first_spike
                        ' becomes the start of the peak search range.
                        If (Not (pm3 Or cambioD)) Then
                            pm3 = True
                            time_at_first_spike = lastIndex
                            rr_time_window = samplingFrequency / 1000 * complex.MAX_QRS_WIDTH_MS
                            error_identificacion = 1
                        End If
                    End If
                Else
                    If (pm3 And Not (cambio2)) Then
                        pm3 = False
                        cambio2 = True
                        error_identificacion = 2
                    End If
                    If (cambioD And Not (pmD)) Then
                        cambioD = False
                        pmD = True
                        error_identificacion = 4
                    End If
                End If
                ' counter holds the samples since the last accepted beat. After two seconds with
                ' no beat, bpm_value drops to 0 and counter goes to -1, which stops the counting
                ' until the next beat.
                If counter >= 0 Then
                    counter += 1
                    If counter > samplingFrequency * 2 Then   'si es mayor a 2 segundos
                        bpm_value = 0
                        counter = -1
                    End If
                End If

                ' After an online beat, bip_state is held False for half the last RR interval.
                If time_without_reading <> 0 Then
                    time_without_reading -= 1
                    bip_state = False
                End If

                If pmD Then
                    pmD = False
                    error_identificacion = 0
                    rr_time_window = 0
                    ' A completed beat is accepted when no previous beat is being timed (counter <
                    ' 0) or the minimum RR spacing has passed; otherwise it is discarded and the
                    ' state is already reset.
                    If (counter < 0 Or counter >= ventana2) Then
                        ' The R index is the extreme of input between the first crossing and now,
                        ' chosen by the polarity of input at the first crossing.
                        Dim index As Int32 = get_max_distance_index(input, time_at_first_spike, lastIndex)
                        If Not online Then
                            add_PK_single_lead(derivacion, index)
                            complexes(derivacion).Add_IndexOf_R(index, counter)
                        End If
                        If counter >= 0 Then
                            ' Samples per beat give beats per minute: at 500 Hz a counter of 400
                            ' gives 60 * 500 / 400 = 75.
                            bpm_value = (60 * samplingFrequency) / counter
                        End If
                        If online Then
                            bip_state = True
                            time_without_reading = counter / 2
                        End If

                        counter = 0
                        Return True
                    End If

                End If
                Return False
            ElseIf lastIndex = (ventana + puntosZonaInestable - 1) Then
                time_without_reading = 0
                bip_state = False
                counter = -1
                ' The window starts at puntosZonaInestable, so buffer position counter2
                ' corresponds to output index counter2 + puntosZonaInestable.
                filtros_pan_tompkins.Last.filters(derivacion).salida.copyTo(puntosZonaInestable, b_adquisicion_buffer, 0, ventana)
                b_threshold = b_adquisicion_buffer.Max * 0.35
                pm3 = False
                cambio2 = False
                cambioD = False
                pmD = False
                error_identificacion = 0
                rr_time_window = 0

                ' Same transitions as the steady-state path, but bpm_value and bip_state are not
                ' updated from beats found here.
                For counter2 = 0 To b_adquisicion_buffer.GetUpperBound(0)
                    valor_a_revisar = b_adquisicion_buffer(counter2)

                    If (rr_time_window <> 0) Then
                        rr_time_window -= 1
                        If (rr_time_window = 0) Then
                            pm3 = False
                            cambio2 = False
                            cambioD = False
                            pmD = True
                            error_identificacion = 5
                        End If
                    End If

                    If (valor_a_revisar > b_threshold) Then
                        If (cambio2) Then
                            cambio2 = False
                            cambioD = True
                            rr_time_window = 0
                            error_identificacion = 3
                        Else
                            If (Not (pm3 Or cambioD)) Then
                                pm3 = True
                                ' Buffer positions are converted back to output indices so the
                                ' peak search reads the right span of input.
                                time_at_first_spike = counter2 + puntosZonaInestable
                                rr_time_window = samplingFrequency / 1000 * complex.MAX_QRS_WIDTH_MS
                                error_identificacion = 1
                            End If
                        End If
                    Else
                        If (pm3 And Not (cambio2)) Then
                            pm3 = False
                            cambio2 = True
                            error_identificacion = 2
                        End If
                        If (cambioD And Not (pmD)) Then
                            cambioD = False
                            pmD = True
                            error_identificacion = 4
                        End If
                    End If


                    ' counter starts at -1, so counting begins only after the first beat in the
                    ' window; the two-second timeout here resets counter to 0 rather than -1.
                    If counter >= 0 Then
                        counter = counter + 1
                        If (counter > samplingFrequency * 2) Then   'si es mayor a 2 segundos
                            bpm_value = 0
                            counter = 0
                        End If
                    End If

                    If (pmD) Then
                        pmD = False
                        rr_time_window = 0
                        error_identificacion = 0
                        ' The first beat is always accepted because counter is still -1.
                        If (counter < 0 Or counter >= ventana2) Then
                            Dim index As Int32 = get_max_distance_index(input, time_at_first_spike, (counter2 + puntosZonaInestable))
                            If Not online Then
                                add_PK_single_lead(derivacion, index)
                                complexes(derivacion).Add_IndexOf_R(index, counter)
                            End If
                            counter = 0
                        End If
                    End If

                Next
            End If
        End If
        ' Reached by every call except the steady-state path, which returns earlier, so the
        ' threshold returns to its default of 200 here.
        b_threshold = 200
        Return False

    End Function

    Protected Friend Function busca_punto_r(ByRef data As complex.ecg_measurements_data, derivacionToma As ecg_derivation.ecg_derivations, input As circularBuffer.circularBuffer(Of Double)) As Boolean

    End Function

    ''' <summary>
    ''' Q is the sample, within 100 ms before R (50 samples at 500 Hz), whose amplitude differs most
    ''' from R's. On ties the earliest sample wins, and if no sample differs, Q stays at R.
    ''' </summary>
    Protected Friend Function busca_punto_q(ByRef data As complex.ecg_measurements_data, derivacionToma As ecg_derivation.ecg_derivations, input As circularBuffer.circularBuffer(Of Double)) As Boolean

        Dim ref_value As Double = input.item(data.point_R)
        Dim max_value As Double = 0
        Dim indiceMaximoQ As Int32 = data.point_R
        ' The range ends at point_R, whose own difference is 0, so R is never chosen over a
        ' differing sample.
        For i = data.point_R - samplingFrequency * 0.1 To data.point_R
            If Math.Abs(input.item(i) - ref_value) > max_value Then
                max_value = Math.Abs(input.item(i) - ref_value)
                indiceMaximoQ = i
            End If
        Next

        data.point_Q = indiceMaximoQ
        Return True

    End Function

    ''' <summary>
    ''' S is the sample, within 100 ms after R, whose amplitude differs most from R's; like Q, it
    ''' stays at R when no sample differs.
    ''' </summary>
    Protected Friend Function busca_punto_s(ByRef data As complex.ecg_measurements_data, derivacionToma As ecg_derivation.ecg_derivations, input As circularBuffer.circularBuffer(Of Double)) As Boolean

        Dim ref_value As Double = input.item(data.point_R)
        Dim max_value As Double = 0
        Dim indiceMaximoS As Int32 = data.point_R
        For i = data.point_R To data.point_R + samplingFrequency * 0.1
            If Math.Abs(input.item(i) - ref_value) > max_value Then
                max_value = Math.Abs(input.item(i) - ref_value)
                indiceMaximoS = i
            End If
        Next
        data.point_S = indiceMaximoS
        Return True

    End Function

    ''' <summary>
    ''' Reads the raw analysis channel, not the input used for R, Q and S, so point_S must index the
    ''' same sample positions there.
    ''' </summary>
    Protected Friend Function busca_punto_j(ByRef data As complex.ecg_measurements_data, derivacionToma As ecg_derivation.ecg_derivations) As Boolean
        'por definicion de WU
        Dim in_ As circularBuffer.circularBuffer(Of Double) = channels(ecg_derivation.ecg_derivations.ANALYSYS_BEGIN).data

        ' If the signal keeps falling for the whole 100 ms after S, J stays at S.
        Dim retornarJ As Int32 = data.point_S
        ' J is the first sample not lower than the one before it, where the descent after S stops.
        ' The first comparison uses the sample before S.
        For i = data.point_S To data.point_S + samplingFrequency * 0.1
            If in_.item(i) >= in_.item(i - 1) Then
                retornarJ = i
                Exit For
            End If
        Next


        data.point_J = retornarJ
        Return True

    End Function

    ''' <summary>
    ''' P onset is placed at a fixed 260 ms before R without reading the signal.
    ''' </summary>
    Protected Friend Function busca_punto_p_onset(ByRef data As complex.ecg_measurements_data, derivacion As ecg_derivation.ecg_derivations) As Boolean


        Dim in_ As circularBuffer.circularBuffer(Of Double) = channels(ecg_derivation.ecg_derivations.ANALYSYS_BEGIN).data

        ' busca el punto PR hacia atras a partir del R.
        Dim PR As Int32 = data.point_R
        ' At 500 Hz with R at 1000 this gives 1000 - 130 = 870; the Double result is rounded back
        ' to Int32.
        PR = PR - 0.26 * samplingFrequency

        data.point_P_onset = PR

        Return True
    End Function

    ''' <summary>
    ''' P offset is placed at a fixed 100 ms before R without reading the signal.
    ''' </summary>
    Protected Friend Function busca_punto_p_offset(ByRef data As complex.ecg_measurements_data, derivacion As ecg_derivation.ecg_derivations) As Boolean
        Dim in_ As circularBuffer.circularBuffer(Of Double) = channels(ecg_derivation.ecg_derivations.ANALYSYS_BEGIN).data

        ' busca el punto PR hacia atras a partir del R.
        Dim TP As Int32 = data.point_R
        'lo disminuyo
        TP = TP - 0.1 * samplingFrequency

        ' At 500 Hz with R at 1000 the offset is 1000 - 50 = 950.
        data.point_P_offset = TP

        Return True
    End Function

    ''' <summary>
    ''' Polarity comes from the first sample: a positive first sample picks the highest value,
    ''' otherwise the lowest. The search starts from 0, so point1 is returned when no sample lies on
    ''' the chosen side of zero.
    ''' </summary>
    Private Function get_max_distance_index(ByRef input As circularBuffer.circularBuffer(Of Double), point1 As Int32, point2 As Int32) As Integer

        ' With samples 0.2, 0.9, 0.5 from point1 the result is the index of 0.9. With -0.1, -0.6,
        ' -0.3 it is the index of -0.6.
        Dim first_is_positive As Boolean = False
        If input.item(point1) > 0 Then
            first_is_positive = True
        End If


        Dim max_value As Double = 0
        Dim max_index As Int32 = point1
        ' Both ends are included and the comparisons are strict, so on a tie the earliest index is
        ' kept.
        For y = point1 To point2
            If first_is_positive Then
                If input.item(y) > max_value Then
                    max_value = input.item(y)
                    max_index = y
                End If
            Else
                If input.item(y) < max_value Then
                    max_value = input.item(y)
                    max_index = y
                End If
            End If

        Next
        Return max_index

    End Function


End Class
