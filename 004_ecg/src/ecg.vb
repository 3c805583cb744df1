' Holds a multi-lead ECG recording and moves each sample from raw hardware counts through scaling,
' a chain of per-lead filters and the derivation of the limb leads III, aVR, aVL and aVF into
' ecg_output, where ecg_analysis looks for beats and heart rate. Samples arrive one at a time
' through add8CHPoint_online, which raises new_qrs, bip_off and new_bpm as the beat detector
' changes state. fuerzaFiltrado rebuilds every derived buffer from ecg_raw in one pass. Both paths
' share the filter chain in filtros, the sampling frequency and puntosZonaInestable, a warm-up
' span of 30 seconds of samples. The nested serialized class saves the raw counts of the eight
' measured leads with their scaling settings as binary or XML, and restores them with the warm-up
' span padded back in.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml.Serialization
Imports System.Xml

Public Class ecg

    ''' <summary>
    ''' Default capacity is 500 points per second for 600 seconds, so buffers hold 500 * 600 + 1 =
    ''' 300001 samples. samplingFrequency is not set here and stays 0 until a caller assigns it.
    ''' </summary>
    Sub New()
        MyBase.New()

        subNew(500, 600)
        init()
    End Sub
    ''' <summary>
    ''' Same as the default constructor but with a caller-chosen rate and length. pointsSecond only
    ''' sizes the buffers and configures ecg_analysis; it does not set samplingFrequency.
    ''' </summary>
    Sub New(pointsSecond As Single, len_seconds As Integer)
        MyBase.New()

        subNew(pointsSecond, len_seconds)
        init()
    End Sub


    ''' <summary>
    ''' Unscaled hardware counts as received. fuerzaFiltrado and the serializer rebuild everything
    ''' from this buffer, and subNew replaces it with a sized buffer.
    ''' </summary>
    Public ecg_raw As New ecg_data(Of UShort)
    ''' <summary>
    ''' ecg_scaled holds counts converted by escalaEcg, and ecg_output holds the filtered leads plus
    ''' the derived limb leads. ecg_new receives the same output points and keeps them until
    ''' clearNewData empties a channel.
    ''' </summary>
    Public ecg_scaled As ecg_data(Of Double)
    Public ecg_output As ecg_data(Of Double)
    Public ecg_new As ecg_data(Of Double)
    Public ecg_analysis As ecg_analysis
    ''' <summary>
    ''' new_qrs fires on the rising edge of bip and bip_off on its falling edge, both only during
    ''' online processing. new_bpm fires on every bpm assignment.
    ''' </summary>
    Public Event new_qrs()
    Public Event new_bpm()
    Public Event bip_off()
    ''' <summary>
    ''' Ordered filter chain. Entry 0 reads ecg_scaled, and each later entry reads the salida of the
    ''' entry before it for the same lead, so list order is processing order.
    ''' </summary>
    Public filtros As New List(Of filtroCanales_str)

    Private _leads_off As New ecg_leads

    Private _study_state As study_states = study_states.IDLE

    ''' <summary>
    ''' Sizes every buffer to pointsSecond * len_seconds + 1 samples; for example, 250 and 60 give
    ''' 15001. Auto offset is switched on here although the field default is False.
    ''' </summary>
    Private Sub subNew(pointsSecond As Single, len_seconds As Integer)
        _maxLen = pointsSecond * len_seconds + 1
        ecg_raw = New ecg_data(Of UShort)(maxLen)
        ecg_scaled = New ecg_data(Of Double)(maxLen)
        ecg_output = New ecg_data(Of Double)(maxLen)
        ecg_new = New ecg_data(Of Double)(maxLen)
        ecg_analysis = New ecg_analysis(pointsSecond, maxLen)
        _useAutoOffset = True
    End Sub

    Sub init()
    End Sub


    Sub clear()
        clearECG(True)
    End Sub
    ''' <summary>
    ''' Resets derived data and filter state so the pipeline can be replayed. With clearRawAlso
    ''' False the raw counts survive, which fuerzaFiltrado relies on. Setting bpm to 0 raises
    ''' new_bpm.
    ''' </summary>
    Sub clearECG(Optional clearRawAlso As Boolean = True)

        bpm = 0
        ecg_scaled.Clear()
        ecg_output.Clear()
        ecg_new.Clear()

        If clearRawAlso Then
            ecg_raw.Clear()
        End If

        ' Each filter keeps its own history, so it is cleared too; otherwise a replay would start
        ' from the previous run's state.
        For Each filt In filtros
            For Each f In filt.filters.Values
                If f IsNot Nothing Then f.clear()
            Next
        Next

        ecg_analysis.Clear()

    End Sub


    ''' <summary>
    ''' Drops the whole chain, so later samples pass through unfiltered until agregaFiltro is called
    ''' again.
    ''' </summary>
    Sub reseteaFiltros()
        filtros.Clear()
        ecg_analysis.reseteaFiltros()
    End Sub
    Sub agregaFiltro(f As circularBuffer.filter)
        Dim nf As New filtroCanales_str

        nf.filters(ecg_derivation.ecg_derivations.I) = f.clone
        nf.filters(ecg_derivation.ecg_derivations.II) = f.clone
        nf.filters(ecg_derivation.ecg_derivations.V1) = f.clone
        nf.filters(ecg_derivation.ecg_derivations.V2) = f.clone
        nf.filters(ecg_derivation.ecg_derivations.V3) = f.clone
        nf.filters(ecg_derivation.ecg_derivations.V4) = f.clone
        nf.filters(ecg_derivation.ecg_derivations.V5) = f.clone
        nf.filters(ecg_derivation.ecg_derivations.V6) = f.clone

        filtros.Add(nf)
    End Sub


    ''' <summary>
    ''' Replays the whole recording offline: rescale ecg_raw, filter whole buffers, copy them to
    ''' ecg_output, derive the limb leads, then run the analysis stages over every index. Each step
    ''' reads the buffer the previous one wrote, so the order matters.
    ''' </summary>
    Sub fuerzaFiltrado()
        clearECG(False)

        For np = 0 To ecg_raw.channels(ecg_derivation.ecg_derivations.I).data.count - 1
            ecg_scaled.Add(escalaEcg(ecg_raw(np)))
        Next
        filterEcg_offline()
        addOutput_offline()
        calculateChannels_offline()

        ' All three feature generators run for every lead and every index before pk_clear and the
        ' peak search begin.
        For Each d In ecg_output.channels.Keys
            For j = 0 To ecg_output.channels(d).data.count - 1
                ecg_analysis.genera_pan_tompkins(d, ecg_output.getData(d), puntosZonaInestable, False, j)
                ecg_analysis.genera_lynn_derivada(d, ecg_output.getData(d), puntosZonaInestable, False, j)
                ecg_analysis.genera_derivada(d, ecg_output.getData(d), puntosZonaInestable, False, j)
            Next
        Next

        ' Peak candidates from any earlier run are dropped before the per-lead search.
        ' multilead_PK_selection then runs once over all leads.
        ecg_analysis.pk_clear()
        For Each d In ecg_output.channels.Keys
            For j = 0 To ecg_output.channels(d).data.count - 1
                ecg_analysis.busca_punto_PK(d, ecg_output.getData(d), puntosZonaInestable, False, Nothing, Nothing, j)
            Next
        Next

        ecg_analysis.multilead_PK_selection()
        ' Wave boundaries are searched only on lead II, complex by complex; the Boolean results
        ' are not used here.
        For Each c In ecg_analysis.complexes(ecg_derivation.ecg_derivations.II).data
            If ecg_analysis.busca_punto_q(c, ecg_derivation.ecg_derivations.II, ecg_output.getData(ecg_derivation.ecg_derivations.II)) Then

            End If
            If ecg_analysis.busca_punto_s(c, ecg_derivation.ecg_derivations.II, ecg_output.getData(ecg_derivation.ecg_derivations.II)) Then

            End If
            If ecg_analysis.busca_punto_j(c, ecg_derivation.ecg_derivations.II) Then

            End If
            If ecg_analysis.busca_punto_p_onset(c, ecg_derivation.ecg_derivations.II) Then

            End If
            If ecg_analysis.busca_punto_p_offset(c, ecg_derivation.ecg_derivations.II) Then

            End If
        Next
    End Sub


    ''' <summary>
    ''' Reruns only the lead II feature generation and beat detection over the existing ecg_output,
    ''' without refiltering. The loop bound comes from raw lead I, so ecg_output is expected to be
    ''' as long as ecg_raw.
    ''' </summary>
    Sub fuerzaBusquedaR()

        ecg_analysis.Clear()
        For j = 0 To ecg_raw.channels(ecg_derivation.ecg_derivations.I).data.count - 1
            ecg_analysis.genera_pan_tompkins(ecg_derivation.ecg_derivations.II, ecg_output.getData(ecg_derivation.ecg_derivations.II), puntosZonaInestable, False, j)
            ecg_analysis.genera_lynn_derivada(ecg_derivation.ecg_derivations.II, ecg_output.getData(ecg_derivation.ecg_derivations.II), puntosZonaInestable, False, j)
            ecg_analysis.genera_derivada(ecg_derivation.ecg_derivations.II, ecg_output.getData(ecg_derivation.ecg_derivations.II), puntosZonaInestable, False, j)
        Next
        For j = 0 To ecg_raw.channels(ecg_derivation.ecg_derivations.I).data.count - 1
            ' Offline detection raises no new_qrs or bip_off, but bip and bpm are still updated,
            ' so new_bpm can fire.
            qrs_detector(False, j)
        Next
    End Sub


    ''' <summary>
    ''' Converts each channel as count / hardwareGain * 1000 / cuentasVolt. With the defaults 400
    ''' and 1000, a count of 2000 becomes 2000 / 400 * 1000 / 1000 = 5. Only channels present in the
    ''' input point are filled.
    ''' </summary>
    Function escalaEcg(inputPoint As strECGPoint(Of UShort)) As strECGPoint(Of Double)
        Dim ret As New strECGPoint(Of Double)
        Dim p As Single

        For Each d As ecg_derivation.ecg_derivations In inputPoint.channels.Keys.ToArray
            p = inputPoint.channels(d)
            ret.channels(d) = p / hardwareGain * 1000 / cuentasVolt
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Runs the filter chain for one sample index and returns the last stage's output per lead. The
    ''' index defaults to the newest sample in ecg_scaled lead I. With no filters the scaled value
    ''' passes through, and any exception yields Nothing.
    ''' </summary>
    Function filterEcg_online(Optional index As Integer = -1) As strECGPoint(Of Double)
        Try

            If index = -1 Then
                index = ecg_scaled.channels(ecg_derivation.ecg_derivations.I).data.count - 1
            End If

            Dim keys() As ecg_derivation.ecg_derivations
            Dim ret As New strECGPoint(Of Double)

            If filtros.Count > 0 Then
                ' During warm-up, while the first stage has produced fewer than
                ' puntosZonaInestable outputs, every channel starts at zero; channels whose filter
                ' is Nothing then keep that zero.
                If filtros(0).filters(ecg_derivation.ecg_derivations.I).salida.count < puntosZonaInestable Then
                    keys = ret.channels.Keys.ToArray
                    For Each d In keys
                        ret.channels(d) = 0
                    Next
                End If

                keys = ret.channels.Keys.ToArray
                For Each d In keys
                    If filtros(0).filters(d) IsNot Nothing Then
                        ret.channels(d) = filtros(0).filters(d).execute(ecg_scaled.channels(d).data, index)
                    End If
                Next

                ' Stage i reads the output history (salida) of stage i-1 for the same lead at the
                ' same index, so stages must be executed in list order.
                For i = 1 To filtros.Count - 1
                    keys = ret.channels.Keys.ToArray
                    For Each d In keys
                        If filtros(i).filters(d) IsNot Nothing Then
                            ret.channels(d) = filtros(i).filters(d).execute(filtros(i - 1).filters(d).salida, index)
                        End If
                    Next
                Next

            Else
                keys = ret.channels.Keys.ToArray
                For Each d In keys
                    ret.channels(d) = ecg_scaled.channels(d).data(index)
                Next
            End If


            Return ret
        Catch
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Offline counterpart in which each stage processes a whole buffer at once and feeds the next
    ''' stage through its salida. ContainsKey skips leads that have no filter, such as the derived
    ''' limb leads. Exceptions are swallowed, leaving whatever stages had completed.
    ''' </summary>
    Sub filterEcg_offline()
        Try

            If filtros.Count > 0 Then
                Dim keys() As ecg_derivation.ecg_derivations
                keys = ecg_scaled.channels.Keys.ToArray
                For Each d In keys
                    If filtros(0).filters.ContainsKey(d) Then
                        If filtros(0).filters(d) IsNot Nothing Then
                            filtros(0).filters(d).execute(ecg_scaled.channels(d).data)
                        End If
                    End If
                Next

                For i = 1 To filtros.Count - 1
                    keys = ecg_scaled.channels.Keys.ToArray
                    For Each d In keys
                        If filtros(i).filters.ContainsKey(d) Then
                            If filtros(i).filters(d) IsNot Nothing Then
                                filtros(i).filters(d).execute(filtros(i - 1).filters(d).salida)
                            End If
                        End If
                    Next
                Next
            End If
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' The same point object is appended to both ecg_output and ecg_new; errors are swallowed.
    ''' </summary>
    Sub addOutput(outputPoint As strECGPoint(Of Double))
        Try
            ecg_output.Add(outputPoint)
            ecg_new.Add(outputPoint)
        Catch
        End Try

    End Sub


    ''' <summary>
    ''' Fills ecg_output from the last stage's salida for each lead that the first stage filters, so
    ''' a lead is copied only if both the first and the last stage have it.
    ''' </summary>
    Sub addOutput_offline()
        If filtros.Count > 0 Then ' Existen filtros
            ecg_output.Clear() ' Elimina canales de salida
            For Each d In filtros(0).filters.Keys.ToArray
                If filtros(filtros.Count - 1).filters.ContainsKey(d) Then
                    If filtros(filtros.Count - 1).filters(d) IsNot Nothing Then
                        filtros(filtros.Count - 1).filters(d).salida.copyTo(ecg_output.channels(d).data)
                    End If
                End If
            Next
        Else
            ecg_output.Clear()
            For Each d In ecg_scaled.channels.Keys.ToArray
                ecg_scaled.channels(d).data.copyTo(ecg_output.channels(d).data)
            Next
            ' The derived leads are left empty for calculateChannels_offline to fill.
            For Each d In {ecg_derivation.ecg_derivations.III, ecg_derivation.ecg_derivations.aVR, ecg_derivation.ecg_derivations.aVL, ecg_derivation.ecg_derivations.aVF}
                ecg_output.channels(d).data.clear()
            Next
        End If
    End Sub


    ''' <summary>
    ''' Online entry for one sample. The order (raw, scaled, filtered, derived leads, output,
    ''' detection) matters because filterEcg_online reads the newest ecg_scaled sample and the
    ''' detector reads ecg_output. An exception anywhere is swallowed, so buffers appended before it
    ''' keep the new sample and later ones do not. A Nothing from filterEcg_online makes
    ''' calculateChannels throw, which is caught the same way.
    ''' </summary>
    Sub add8CHPoint_online(inputPoint As strECGPoint(Of UShort))
        Dim outputFiltered As strECGPoint(Of Double)

        Try
            ecg_raw.Add(inputPoint)

            '****************************************************************
            'Convierte a Volts
            ecg_scaled.Add(escalaEcg(inputPoint))
            'filtrado
            outputFiltered = filterEcg_online()
            'deduce las derivadas no medidas
            'Calculates other derivations
            calculateChannels(outputFiltered)
            addOutput(outputFiltered)


            ' The Pan-Tompkins feature for lead II is generated from ecg_scaled here, while the
            ' detector below reads lead II from ecg_output.
            ecg_analysis.genera_pan_tompkins(ecg_derivation.ecg_derivations.II, ecg_scaled.getData(ecg_derivation.ecg_derivations.II), puntosZonaInestable, True)

            qrs_detector(True)

        Catch
        End Try
    End Sub


    Private Sub calculateChannels(ByRef p As strECGPoint(Of Double))
        With p
            Dim v As Double

            v = .channels(ecg_derivation.ecg_derivations.II) - .channels(ecg_derivation.ecg_derivations.I)
            .channels(ecg_derivation.ecg_derivations.III) = v

            v = .channels(ecg_derivation.ecg_derivations.III) / 2 - .channels(ecg_derivation.ecg_derivations.II)
            .channels(ecg_derivation.ecg_derivations.aVR) = v

            v = .channels(ecg_derivation.ecg_derivations.I) - .channels(ecg_derivation.ecg_derivations.II) / 2
            .channels(ecg_derivation.ecg_derivations.aVL) = v

            v = .channels(ecg_derivation.ecg_derivations.III) + .channels(ecg_derivation.ecg_derivations.I) / 2
            .channels(ecg_derivation.ecg_derivations.aVF) = v
        End With
    End Sub


    ''' <summary>
    ''' Walks ecg_output by the indexes of lead I, derives the limb leads for each point and appends
    ''' them. The derived channels must therefore start empty for their indexes to line up with lead
    ''' I.
    ''' </summary>
    Private Sub calculateChannels_offline()
        With ecg_output
            For n = 0 To .channels(ecg_derivation.ecg_derivations.I).data.count - 1

                Dim s As strECGPoint(Of Double) = .item(n)
                calculateChannels(s)
                .channels(ecg_derivation.ecg_derivations.III).data.Add(s.channels(ecg_derivation.ecg_derivations.III))
                .channels(ecg_derivation.ecg_derivations.aVR).data.Add(s.channels(ecg_derivation.ecg_derivations.aVR))
                .channels(ecg_derivation.ecg_derivations.aVL).data.Add(s.channels(ecg_derivation.ecg_derivations.aVL))
                .channels(ecg_derivation.ecg_derivations.aVF).data.Add(s.channels(ecg_derivation.ecg_derivations.aVF))

            Next
        End With
    End Sub


    ''' <summary>
    ''' Runs the peak search on lead II of ecg_output with copies of bip and bpm, then compares the
    ''' values after the call with the stored ones. Online only, bip going from false to true raises
    ''' new_qrs and from true to false raises bip_off. bpm is reassigned only when it changed,
    ''' because its setter raises new_bpm on every assignment.
    ''' </summary>
    Private Sub qrs_detector(online As Boolean, Optional lastIndex As Integer = -1)

        Dim bip_state As Boolean = bip
        Dim bpm_value As Integer = bpm
        ecg_analysis.busca_punto_PK(ecg_derivation.ecg_derivations.II, ecg_output.getData(ecg_derivation.ecg_derivations.II), puntosZonaInestable, online, bip_state, bpm_value, lastIndex)

        If online Then
            If bip And Not bip_state Then
                RaiseEvent bip_off()
            ElseIf Not bip And bip_state Then
                RaiseEvent new_qrs()
            End If
        End If

        bip = bip_state
        If bpm <> bpm_value Then
            bpm = bpm_value
        End If

    End Sub


    ''' <summary>
    ''' Empties the pending-output buffer of one lead; a value not listed leaves ecg_new untouched.
    ''' </summary>
    Sub clearNewData(ByVal canal As ecg_derivation.ecg_derivations)
        Select Case canal
            Case ecg_derivation.ecg_derivations.I
                ecg_new.channels(ecg_derivation.ecg_derivations.I).data.Clear()
            Case ecg_derivation.ecg_derivations.II
                ecg_new.channels(ecg_derivation.ecg_derivations.II).data.Clear()
            Case ecg_derivation.ecg_derivations.III
                ecg_new.channels(ecg_derivation.ecg_derivations.III).data.Clear()
            Case ecg_derivation.ecg_derivations.aVR
                ecg_new.channels(ecg_derivation.ecg_derivations.aVR).data.Clear()
            Case ecg_derivation.ecg_derivations.aVL
                ecg_new.channels(ecg_derivation.ecg_derivations.aVL).data.Clear()
            Case ecg_derivation.ecg_derivations.aVF
                ecg_new.channels(ecg_derivation.ecg_derivations.aVF).data.Clear()
            Case ecg_derivation.ecg_derivations.V1
                ecg_new.channels(ecg_derivation.ecg_derivations.V1).data.Clear()
            Case ecg_derivation.ecg_derivations.V2
                ecg_new.channels(ecg_derivation.ecg_derivations.V2).data.Clear()
            Case ecg_derivation.ecg_derivations.V3
                ecg_new.channels(ecg_derivation.ecg_derivations.V3).data.Clear()
            Case ecg_derivation.ecg_derivations.V4
                ecg_new.channels(ecg_derivation.ecg_derivations.V4).data.Clear()
            Case ecg_derivation.ecg_derivations.V5
                ecg_new.channels(ecg_derivation.ecg_derivations.V5).data.Clear()
            Case ecg_derivation.ecg_derivations.V6
                ecg_new.channels(ecg_derivation.ecg_derivations.V6).data.Clear()
        End Select
    End Sub


    Public ReadOnly Property leads_off As ecg_leads
        Get
            Return _leads_off
        End Get
    End Property

    Public Property study_state As study_states
        Get
            Return _study_state
        End Get
        Set(ByVal value As study_states)
            _study_state = value
        End Set
    End Property


    ''' <summary>
    ''' Converts a sample index to elapsed time, counting from the end of the warm-up span. Example
    ''' at 500 Hz: puntosZonaInestable is 15000, so index 60250 gives 45250 / 500 = 90.5 s, shown as
    ''' 01:30.500, or 00:01:30.500 with hours.
    ''' </summary>
    Public Function index_to_time(ByVal index As Integer, Optional showHours As Boolean = False) As String
        Dim time As TimeSpan = TimeSpan.FromSeconds((index - puntosZonaInestable) / samplingFrequency)
        If showHours Then
            index_to_time = String.Format("{0:00}:{1:00}:{2:00}.{3:000}",
                                              IIf(time.TotalHours >= 0, Int(time.TotalHours), Int(time.TotalHours) + 1),
                                              time.Minutes, time.Seconds, time.Milliseconds)
        Else
            ' The leading field is a total rather than a component, so 75 minutes shows as 75
            ' rather than wrapping. Int rounds down, so 1 is added for negative spans to move the
            ' count toward zero.
            index_to_time = String.Format("{0:00}:{1:00}.{2:000}",
                                          IIf(time.TotalMinutes >= 0, Int(time.TotalMinutes), Int(time.TotalMinutes) + 1),
                                          time.Seconds, time.Milliseconds)
        End If
    End Function

    ''' <summary>
    ''' Maps a display layout to the leads it shows. 3x4 and I_V6 both give all twelve leads in
    ''' standard order, and any value not listed gives an empty array.
    ''' </summary>
    Public Shared Function getDerivations(ByVal presentation As ecg_presentation.ecg_presentations) As ecg_derivation.ecg_derivations()
        Dim derivations As New List(Of ecg_derivation.ecg_derivations)

        Select Case presentation
            Case ecg_presentation.ecg_presentations.ECG_PRESENTATION_I
                derivations.Add(ecg_derivation.ecg_derivations.I)
            Case ecg_presentation.ecg_presentations.ECG_PRESENTATION_II
                derivations.Add(ecg_derivation.ecg_derivations.II)
            Case ecg_presentation.ecg_presentations.ECG_PRESENTATION_III
                derivations.Add(ecg_derivation.ecg_derivations.III)
            Case ecg_presentation.ecg_presentations.ECG_PRESENTATION_AVR
                derivations.Add(ecg_derivation.ecg_derivations.aVR)
            Case ecg_presentation.ecg_presentations.ECG_PRESENTATION_AVL
                derivations.Add(ecg_derivation.ecg_derivations.aVL)
            Case ecg_presentation.ecg_presentations.ECG_PRESENTATION_AVF
                derivations.Add(ecg_derivation.ecg_derivations.aVF)
            Case ecg_presentation.ecg_presentations.ECG_PRESENTATION_V1
                derivations.Add(ecg_derivation.ecg_derivations.V1)
            Case ecg_presentation.ecg_presentations.ECG_PRESENTATION_V2
                derivations.Add(ecg_derivation.ecg_derivations.V2)
            Case ecg_presentation.ecg_presentations.ECG_PRESENTATION_V3
                derivations.Add(ecg_derivation.ecg_derivations.V3)
            Case ecg_presentation.ecg_presentations.ECG_PRESENTATION_V4
                derivations.Add(ecg_derivation.ecg_derivations.V4)
            Case ecg_presentation.ecg_presentations.ECG_PRESENTATION_V5
                derivations.Add(ecg_derivation.ecg_derivations.V5)
            Case ecg_presentation.ecg_presentations.ECG_PRESENTATION_V6
                derivations.Add(ecg_derivation.ecg_derivations.V6)
            Case ecg_presentation.ecg_presentations.ECG_PRESENTATION_I_III
                derivations.Add(ecg_derivation.ecg_derivations.I)
                derivations.Add(ecg_derivation.ecg_derivations.II)
                derivations.Add(ecg_derivation.ecg_derivations.III)
            Case ecg_presentation.ecg_presentations.ECG_PRESENTATION_3x4,
                 ecg_presentation.ecg_presentations.ECG_PRESENTATION_I_V6
                derivations.Add(ecg_derivation.ecg_derivations.I)
                derivations.Add(ecg_derivation.ecg_derivations.II)
                derivations.Add(ecg_derivation.ecg_derivations.III)
                derivations.Add(ecg_derivation.ecg_derivations.aVR)
                derivations.Add(ecg_derivation.ecg_derivations.aVL)
                derivations.Add(ecg_derivation.ecg_derivations.aVF)
                derivations.Add(ecg_derivation.ecg_derivations.V1)
                derivations.Add(ecg_derivation.ecg_derivations.V2)
                derivations.Add(ecg_derivation.ecg_derivations.V3)
                derivations.Add(ecg_derivation.ecg_derivations.V4)
                derivations.Add(ecg_derivation.ecg_derivations.V5)
                derivations.Add(ecg_derivation.ecg_derivations.V6)

        End Select

        Return derivations.ToArray
    End Function

    ''' <summary>
    ''' Scans samples startIndex to endIndex inclusive over every requested lead, reading from
    ''' ecg_output when it has the lead and otherwise from ecg_analysis. min and max start as NaN so
    ''' the first sample sets both, and with no leads they stay NaN. med is half the span: min -1
    ''' and max 3 give 2.
    ''' </summary>
    Function get_max_min(ByVal derivaciones() As ecg_derivation.ecg_derivations, ByVal startIndex As Integer, ByVal endIndex As Integer) As typedefs.strMinMax
        get_max_min.min = Single.NaN
        get_max_min.max = Single.NaN

        For Each nder As ecg_derivation.ecg_derivations In derivaciones
            Dim chan As ecg_data(Of Double).channel
            If ecg_output.channels.ContainsKey(nder) Then
                chan = ecg_output.channels(nder)
            Else
                chan = ecg_analysis.channels(nder)
            End If

            With chan.data
                For n = startIndex To endIndex
                    If Single.IsNaN(get_max_min.min) Or get_max_min.min > .item(n) Then
                        get_max_min.min = .item(n)
                    End If
                    If Single.IsNaN(get_max_min.max) Or get_max_min.max < .item(n) Then
                        get_max_min.max = .item(n)
                    End If
                Next
            End With
        Next
        get_max_min.med = (get_max_min.max - get_max_min.min) / 2
    End Function


    ''' <summary>
    ''' Looks the lead up in ecg_output first, then in ecg_analysis, and returns Nothing when
    ''' neither has it.
    ''' </summary>
    Function getOutputData(ByVal canal As ecg_derivation.ecg_derivations) As circularBuffer.circularBuffer(Of Double)

        If ecg_output.channels.ContainsKey(canal) Then
            getOutputData = ecg_output.getData(canal)
        ElseIf ecg_analysis.channels.ContainsKey(canal) Then
            getOutputData = ecg_analysis.getData(canal)
        Else
            getOutputData = Nothing
        End If
    End Function

    ''' <summary>
    ''' Converts a sample distance to milliseconds: 250 samples at 500 Hz give 1000 * 250 / 500 =
    ''' 500 ms. The result is negative when point2 precedes point1.
    ''' </summary>
    Function calc_ms(ByVal point1 As Integer, ByVal point2 As Integer) As Single
        calc_ms = 1000 * (point2 - point1) / samplingFrequency
    End Function

    ''' <summary>
    ''' Converts a beat interval in samples to beats per minute: 400 samples at 500 Hz are 0.8 s,
    ''' giving 60 / 0.8 = 75. Equal points divide by zero in floating point and give infinity
    ''' instead of an exception.
    ''' </summary>
    Function calc_bpm(ByVal point1 As Integer, ByVal point2 As Integer) As Single
        calc_bpm = 60 / ((point2 - point1) / samplingFrequency)
    End Function


    Public Event samplingFrequencyChanged(samplingFrequency As Single)
    Private _samplingFrequency As Single = 0
    ''' <summary>
    ''' Only a real change is applied; it is pushed to ecg_analysis and announced.
    ''' puntosZonaInestable follows this value, so changing the rate also changes the warm-up length
    ''' and the offset used by index_to_time and the serializer.
    ''' </summary>
    Public Property samplingFrequency As Single
        Get
            Return _samplingFrequency
        End Get
        Set(ByVal value As Single)
            If _samplingFrequency <> value Then
                _samplingFrequency = value
                ecg_analysis.samplingFrequency = _samplingFrequency
                RaiseEvent samplingFrequencyChanged(_samplingFrequency)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Warm-up span of 30 seconds of samples, for example 15000 at 500 Hz. It is 0 while
    ''' samplingFrequency is unset.
    ''' </summary>
    ReadOnly Property puntosZonaInestable As Single
        Get
            Return samplingFrequency * 30
        End Get
    End Property

    ''' <summary>
    ''' cuentasVolt and hardwareGain are divisors in escalaEcg. Changing them affects only samples
    ''' scaled afterwards or a later fuerzaFiltrado replay.
    ''' </summary>
    Private _cuentasVolt As Single = 1000
    Public Property cuentasVolt As Single
        Get
            Return _cuentasVolt
        End Get
        Set(ByVal value As Single)
            _cuentasVolt = value
        End Set
    End Property

    Private _hardwareGain As Single = 400
    Public Property hardwareGain As Single
        Get
            Return _hardwareGain
        End Get
        Set(ByVal value As Single)
            _hardwareGain = value
        End Set
    End Property


    Private _useAutoOffset As Boolean = False
    Public Property useAutoOffset As Boolean
        Get
            Return _useAutoOffset
        End Get
        Set(value As Boolean)
            _useAutoOffset = value
        End Set
    End Property
    Private _maxLen As Integer

    Public ReadOnly Property maxLen As Integer
        Get
            Return _maxLen
        End Get
    End Property

    Private _centroImpresion As ULong = 0
    Public Property centroImpresion As ULong
        Get
            Return _centroImpresion
        End Get
        Set(ByVal value As ULong)
            _centroImpresion = value
        End Set
    End Property

    Private _bpm As Integer = 0
    ''' <summary>
    ''' The setter raises new_bpm even when the value is unchanged, so callers that want events only
    ''' on change must compare first, as qrs_detector does.
    ''' </summary>
    Property bpm As Integer
        Get
            Return _bpm
        End Get
        Set(ByVal value As Integer)

            _bpm = value
            RaiseEvent new_bpm()
        End Set
    End Property

    ''' <summary>
    ''' Beat flag as last reported by the detector; qrs_detector compares against its previous value
    ''' to find edges.
    ''' </summary>
    Private _bip As Boolean = False
    Property bip As Boolean
        Get
            Return _bip
        End Get
        Set(ByVal value As Boolean)
            _bip = value
        End Set
    End Property

    Public Enum study_states
        IDLE
        RECORDING
        FINISHED
    End Enum

    Private serialized_data As New serialized
    Public Sub serializable_prepare()
        Dim derivaciones As New List(Of ecg_derivation.ecg_derivations)
        derivaciones.Add(ecg_derivation.ecg_derivations.I)
        derivaciones.Add(ecg_derivation.ecg_derivations.II)
        derivaciones.Add(ecg_derivation.ecg_derivations.V1)
        derivaciones.Add(ecg_derivation.ecg_derivations.V2)
        derivaciones.Add(ecg_derivation.ecg_derivations.V3)
        derivaciones.Add(ecg_derivation.ecg_derivations.V4)
        derivaciones.Add(ecg_derivation.ecg_derivations.V5)
        derivaciones.Add(ecg_derivation.ecg_derivations.V6)
        serialized_data.prepare(Me, derivaciones.ToArray)
    End Sub
    ''' <summary>
    ''' Refreshes serialized_data from the current recording, then writes it with BinaryFormatter
    ''' into a byte array.
    ''' </summary>
    Public Function serialize_bin() As Byte()

        serializable_prepare()

        Dim bf As New BinaryFormatter
        Using Mystream As New MemoryStream()
            bf.Serialize(Mystream, serialized_data)
            Return Mystream.ToArray
        End Using
    End Function


    ''' <summary>
    ''' Refreshes serialized_data and writes it as XML to a string through an XmlWriter wrapped
    ''' around a StringWriter.
    ''' </summary>
    Public Function serialize_xml() As String


        serializable_prepare()

        Dim x As XmlSerializer = New XmlSerializer(GetType(serialized))
        Using stringWriter As New StringWriter ' Prepare the serializer to write to this StringWriter variable...
            Using xmlWriter As XmlWriter = XmlWriter.Create(stringWriter, New XmlWriterSettings() With {.Encoding = System.Text.Encoding.UTF8})
                x.Serialize(xmlWriter, serialized_data) ' Serialize into the XmlWriter, which leaves the data in the StringWriter
                Return stringWriter.ToString ' Return as a string.
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Decodes the bytes as UTF-8 and delegates to the string overload.
    ''' </summary>
    Public Function deserialize_xml(ByVal ser As Byte()) As Boolean
        Return deserialize_xml(System.Text.Encoding.UTF8.GetString(ser))
    End Function
    ''' <summary>
    ''' Returns False only when deserialization yields Nothing; malformed XML makes XmlSerializer
    ''' throw instead. On success the loaded settings and raw counts replace this recording.
    ''' </summary>
    Public Function deserialize_xml(ByVal ser As String) As Boolean

        Dim x As XmlSerializer = New XmlSerializer(GetType(serialized))
        Dim stringReader As New StringReader(ser) ' Set up the serializer to read from this StringReader variable...
        serialized_data = x.Deserialize(stringReader)
        If serialized_data Is Nothing Then
            Return False
        End If
        serialized_data.to_ecg(Me) ' actualiza variables con la información recibida
        Return True

    End Function

    ''' <summary>
    ''' Transfer form of a recording: scaling settings plus raw counts per lead, with the warm-up
    ''' span removed. XmlSerializer needs the public parameterless constructor to create it.
    ''' </summary>
    <Serializable()>
    <XmlRoot("ecg", Namespace:="", IsNullable:=False)> _
    Public Class serialized

        <Serializable()>
        Public Structure channel
            Public derivation As ecg_derivation.ecg_derivations
            Public rawdata As List(Of UShort)
        End Structure

        Public Sub New()

        End Sub

        Private _samplingFrequency As Single = 0
        Public Property samplingFrequency As Single
            Get
                Return _samplingFrequency
            End Get
            Set(ByVal value As Single)
                _samplingFrequency = value
            End Set
        End Property

        Private _cuentasVolt As Single = 0
        Public Property cuentasVolt As Single
            Get
                Return _cuentasVolt
            End Get
            Set(ByVal value As Single)
                _cuentasVolt = value
            End Set
        End Property

        Private _hardwareGain As Single = 0
        Public Property hardwareGain As Single
            Get
                Return _hardwareGain
            End Get
            Set(ByVal value As Single)
                _hardwareGain = value
            End Set
        End Property

        ''' <summary>
        ''' Defaults to 8 and is not updated by prepare, so it need not match channels.Count.
        ''' </summary>
        Private _channel_count As Byte = 8
        Public Property channel_count As Byte
            Get
                Return _channel_count
            End Get
            Set(ByVal value As Byte)
                _channel_count = value
            End Set
        End Property

        Public channels As New List(Of channel)
        ''' <summary>
        ''' Copies the scaling settings and each requested lead's raw counts, then drops the first
        ''' puntosZonaInestable samples. At 500 Hz the first 15000 are removed, so a lead must hold
        ''' at least that many or RemoveRange throws.
        ''' </summary>
        Public Sub prepare(ByRef iecg As ecg, derivations() As ecg_derivation.ecg_derivations)
            With iecg
                samplingFrequency = .samplingFrequency
                cuentasVolt = .cuentasVolt
                hardwareGain = .hardwareGain
            End With
            With iecg.ecg_raw
                channels.Clear()

                For Each d As ecg_derivation.ecg_derivations In derivations
                    Dim c As New channel
                    With c
                        ' A new channel structure has no list yet, so one is created.
                        If .rawdata Is Nothing Then .rawdata = New List(Of UShort)
                        .rawdata.Clear()
                        .derivation = d
                        .rawdata.AddRange(iecg.ecg_raw.getData(.derivation).toArray())
                        .rawdata.RemoveRange(0, iecg.puntosZonaInestable)
                    End With
                    channels.Add(c)
                Next
            End With
        End Sub

        ''' <summary>
        ''' Loads the settings first, so puntosZonaInestable below uses the stored sampling
        ''' frequency, then clears this ecg including its raw data. Each lead is rebuilt by
        ''' prepending puntosZonaInestable copies of its first stored count, which restores the
        ''' length removed by prepare. A lead with no counts throws at rawdata(0).
        ''' </summary>
        Public Sub to_ecg(ByRef iecg As ecg)
            With iecg
                .samplingFrequency = samplingFrequency
                .cuentasVolt = cuentasVolt
                .hardwareGain = hardwareGain
            End With
            With iecg
                .clear()
                For Each c As channel In channels
                    .ecg_raw.getData(c.derivation).addRange(Enumerable.Repeat(c.rawdata(0), iecg.puntosZonaInestable).ToArray)
                    .ecg_raw.getData(c.derivation).addRange(c.rawdata.ToArray())
                Next
            End With
        End Sub


    End Class

End Class
