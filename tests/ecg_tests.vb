Imports circularBuffer
Imports ecg

Public Class ecg_tests

    ' Synthetic 500 Hz ECG, 75 bpm by default: one beat every periodo samples, R in the middle of
    ' each beat with a Q dip 12 samples before and an S dip 12 samples after. Lead I is half of lead II.
    Private Function muestra(n As Integer, Optional ganancia As Double = 1, Optional periodo As Integer = 400) As strECGPoint(Of UShort)
        Dim t As Double = (n Mod periodo) - periodo \ 2
        Dim mv As Double = ganancia * (1.5 * Math.Exp(-(t / 6) ^ 2) - 0.3 * Math.Exp(-((t + 12) / 5) ^ 2) - 0.5 * Math.Exp(-((t - 12) / 5) ^ 2))
        Dim p As New strECGPoint(Of UShort)
        ' The keys are copied to an array first, so the loop does not enumerate the collection it
        ' writes values into.
        For Each d In p.channels.Keys.ToArray
            p.channels(d) = CUShort(2000 + If(d = ecg_derivation.ecg_derivations.I, 200, 400) * mv)
        Next
        Return p
    End Function

    ' The filters a caller hands in: baseline removal, Pan-Tompkins (squared derivative and 20 ms
    ' integration) and the two derivatives the offline analysis runs.
    Private Function nuevo_ecg(Optional linea_base As Boolean = True) As ecg.ecg
        Dim e As New ecg.ecg(500, 60)
        Dim n As Integer = e.maxLen
        e.samplingFrequency = 500
        ' y[n] = x[n] − x[n−1] + 0.995·y[n−1]. The numerator sums to zero, so the constant 2000
        ' offset from muestra settles to zero.
        If linea_base Then e.agregaFiltro(New filter_iir("linea base", {1.0, -1.0}, {1.0, -0.995}, n, 1))
        With e.ecg_analysis
            ' The first filter squares (2x[n] + x[n−1] − x[n−3] − 2x[n−4])/8; the second averages
            ' the last 10 of those values with weights of 0.1.
            .agregaFiltros_pan_tompkins({New filter_derivada_potencia("derivada", {0, 1, 3, 4}, {0.25, 0.125, -0.125, -0.25}, 2, 1, n),
                                         New filter_derivada("integracion", Enumerable.Range(0, 10).ToArray, Enumerable.Repeat(1 / 10, 10).ToArray, 1, n)})
            .agregaFiltro_lynn_derivada({New filter_derivada("lynn", {0, 1}, {1.0, -1.0}, 1, n)})
            .agregaFiltro_derivada({New filter_derivada("derivada", {0, 2}, {1.0, -1.0}, 1, n)})
        End With
        Return e
    End Function

    Private Function grabado(muestras As Integer, Optional ganancia_final As Double = 1) As ecg.ecg
        Dim e = nuevo_ecg()
        For n = 0 To muestras - 1
            ' The last 1500 samples, 3 s at 500 Hz, use ganancia_final; with 20000 samples, that
            ' is sample 18500 onward.
            e.ecg_raw.Add(muestra(n, If(n >= muestras - 1500, ganancia_final, 1)))
        Next
        Return e
    End Function

    ' R of every beat from the end of the 30 s unstable zone (sample 15000) to the end of a 40 s record.
    Private ReadOnly latidos As Integer() = Enumerable.Range(0, 13).Select(Function(k) 15000 + 400 * k).ToArray

    Private Function puntos_R(e As ecg.ecg) As Integer()
        Return e.ecg_analysis.complexes(ecg_derivation.ecg_derivations.II).data.Select(Function(c) c.point_R).ToArray
    End Function

    <Fact>
    Public Sub online_acquisition_gives_bpm_and_raises_new_qrs()
        Dim e = nuevo_ecg()
        Dim qrs As Integer = 0
        AddHandler e.new_qrs, Sub() qrs += 1
        For n = 0 To 19999
            e.add8CHPoint_online(muestra(n, , 150))
        Next
        ' 150 samples between beats at 500 Hz; one sample more would read 199.
        Assert.Equal(200, e.bpm)
        Assert.Equal(27, qrs)
    End Sub

    <Fact>
    Public Sub offline_finds_one_R_per_beat_with_Q_before_and_S_after()
        Dim e = grabado(20000)
        e.fuerzaFiltrado()
        Assert.Equal(latidos, puntos_R(e))
        For Each c In e.ecg_analysis.complexes(ecg_derivation.ecg_derivations.II).data
            Assert.True(c.point_Q < c.point_R AndAlso c.point_R < c.point_S)
        Next
        ' 400 samples at 500 Hz is 0.8 s, which is the 75 bpm of muestra.
        Assert.All(e.ecg_analysis.complexes(ecg_derivation.ecg_derivations.II).data.Skip(2), Sub(c) Assert.Equal(400, c.R_R_distance_points))
        e.fuerzaBusquedaR()
        Assert.Equal(latidos, puntos_R(e))
    End Sub

    <Fact>
    Public Sub offline_threshold_comes_from_the_two_seconds_before_each_sample()
        ' The record ends with three seconds of beats three times larger.
        Dim e = grabado(20000, 3)
        ' The beats at 18600, 19000, 19400 and 19800 are tripled, yet the expected R samples do
        ' not change.
        e.fuerzaFiltrado()
        Assert.Equal(latidos, puntos_R(e))
    End Sub

    <Fact>
    Public Sub offline_without_filters_derived_leads_hold_only_derived_values()
        Dim e = nuevo_ecg(False)
        For n = 0 To 15999
            e.ecg_raw.Add(muestra(n))
        Next
        e.fuerzaFiltrado()
        With e.ecg_output
            Assert.Equal(16000, .getData(ecg_derivation.ecg_derivations.III).count)
            ' Lead III must equal II − I; it is checked at sample 200, which is an R peak.
            Assert.Equal(.getData(ecg_derivation.ecg_derivations.II)(200) - .getData(ecg_derivation.ecg_derivations.I)(200), .getData(ecg_derivation.ecg_derivations.III)(200))
        End With
    End Sub

    <Fact>
    Public Sub xml_round_trip_gives_back_the_raw_data()
        Dim e = grabado(16000)
        Dim copia As New ecg.ecg(500, 60)
        Assert.True(copia.deserialize_xml(e.serialize_xml()))
        Assert.Equal(500.0F, copia.samplingFrequency)
        For Each d In {ecg_derivation.ecg_derivations.I, ecg_derivation.ecg_derivations.V6}
            Assert.Equal(e.ecg_raw.getData(d).toArray.Skip(15000), copia.ecg_raw.getData(d).toArray.Skip(15000))
        Next
    End Sub

    <Fact>
    Public Sub serialize_bin_returns_bytes()
        Assert.NotEmpty(grabado(16000).serialize_bin())
    End Sub

    <Fact>
    Public Sub names_come_from_the_resource()
        Assert.Equal("x0.25", ecg_gain.Name(ecg_gain.ecg_gains.ECG_GAIN_X0_25))
        Assert.Equal("500mm/s", ecg_speed.ecg_speed_500mm.ToString)
        Assert.Equal("6x1 (V1-V6)", ecg_presentation.Name(ecg_presentation.ecg_presentations.ECG_PRESENTATION_6x1__V1_V6))
        For Each p As ecg_presentation.ecg_presentations In [Enum].GetValues(GetType(ecg_presentation.ecg_presentations))
            Assert.NotEqual(p.ToString, ecg_presentation.Name(p))
        Next
    End Sub

    <Fact>
    Public Sub helpers_convert_indices_and_find_extremes()
        Dim e = nuevo_ecg()
        ' 15750 samples is 31.5 s at 500 Hz. The time shown, 1.5 s, counts from the end of the 30
        ' s zone.
        Assert.Equal("00:01.500", e.index_to_time(15750))
        ' 400 samples is 0.8 s, so 60/0.8 = 75 bpm; 250 samples is 500 ms.
        Assert.Equal(75.0F, e.calc_bpm(0, 400))
        Assert.Equal(500.0F, e.calc_ms(0, 250))
        Assert.Equal({ecg_derivation.ecg_derivations.I, ecg_derivation.ecg_derivations.II, ecg_derivation.ecg_derivations.III},
                     ecg.ecg.getDerivations(ecg_presentation.ecg_presentations.ECG_PRESENTATION_I_III))
        e.ecg_output.getData(ecg_derivation.ecg_derivations.I).addRange({-1.0, 3.0, 2.0})
        Dim mm = e.get_max_min({ecg_derivation.ecg_derivations.I}, 0, 2)
        Assert.Equal(-1.0F, mm.min)
        Assert.Equal(3.0F, mm.max)
    End Sub

    <Fact>
    Public Sub beep_is_a_wav_of_the_asked_length()
        Dim wav = New ecg_sounds.BeepFile(100, 3000, 100).output.ToArray
        ' The file is a 44-byte RIFF header followed by 4410 frames of 4 bytes each.
        Assert.Equal(44 + 4410 * 4, wav.Length)
        Assert.Equal("RIFF", Text.Encoding.ASCII.GetString(wav, 0, 4))
        Assert.Equal("WAVE", Text.Encoding.ASCII.GetString(wav, 8, 4))
    End Sub

    <Fact>
    Public Sub leads_off_mask_maps_bits_to_electrodes()
        Dim l As New ecg_leads With {.leads = 18}
        ' 18 is binary 10010, where bit 1 is RA and bit 4 is V1. Setting LA adds bit 0, which
        ' gives 19.
        Assert.True(l.RA And l.V1 And Not l.LA)
        Assert.Equal("RA, V1", l.leads_string)
        l.LA = True
        Assert.Equal(19, CInt(l.leads))
    End Sub

End Class
