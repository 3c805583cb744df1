' Holds one ECG study: patient, record, description, settings and diagnosis objects, two raw byte
' buffers, and the per-lead sample lists decoded from those buffers. extrae_ecg turns
' ecg_data_buffer, a stream of 16-byte frames, into twelve lead lists. extrae_ecg_meas turns
' ecg_meas_data_buffer, which holds per-lead strips followed by a measurement block, into the
' *_meas lists and the meas_* integers. Each decoder must run after its buffer is filled and after
' ecg_description holds adc_resolution and magnification; getOutputData and getOutputData_meas
' then hand out copies.
Imports System.ComponentModel

Public Class registro
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Every decoded sample is multiplied by this 0.8 factor before the ADC resolution and
    ''' magnification scaling.
    ''' </summary>
    Private Const CORRECCION_MANUAL As Double = 0.8

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raised only through registro_updated; the public fields below change without notification.
    ''' </summary>
    Private Sub NotifyPropertyChanged(info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Public patient_info As New patient_info
    Public record_info As New record_info
    Public ecg_description As New ecg_description
    Public ecg_settings As New ecg_settings
    Public diagnosis As New diagnosis

    ''' <summary>
    ''' Must hold a whole number of 16-byte frames, because a trailing partial frame makes
    ''' BitConverter.ToInt16 throw.
    ''' </summary>
    Public ecg_data_buffer As New List(Of Byte)
    ''' <summary>
    ''' Index is the sample number. After extrae_ecg, all twelve lists hold the same count, since
    ''' each frame appends once to every list.
    ''' </summary>
    Public der_i, der_ii, der_iii, der_avr, der_avl, der_avf, der_v1, der_v2, der_v3, der_v4, der_v5, der_v6 As New List(Of Double)

    ''' <summary>
    ''' Must hold at least 19958 bytes, because the last measurement read by extrae_ecg_meas starts
    ''' at byte 19956.
    ''' </summary>
    Public ecg_meas_data_buffer As New List(Of Byte)
    Public der_i_meas, der_ii_meas, der_iii_meas, der_avr_meas, der_avl_meas, der_avf_meas, der_v1_meas, der_v2_meas, der_v3_meas, der_v4_meas, der_v5_meas, der_v6_meas As New List(Of Double)

    ''' <summary>
    ''' Read from the measurement block starting at byte 19224, with a 26-byte stride in declaration
    ''' order.
    ''' </summary>
    Public meas_p_start, meas_p_end, meas_qrs_start, meas_qrs_end, meas_t_start, meas_t_end As Integer
    ''' <summary>
    ''' These values and the amplitude and axis fields below are consecutive Int16 values from byte
    ''' 19932, in declaration order.
    ''' </summary>
    Public meas_hr, meas_p, meas_pr, meas_qrs, meas_qt, meas_qtc As Integer
    Public meas_rv5, meas_rv6, meas_sv1, meas_sv2 As Integer
    Public meas_axis_p, meas_axis_qrs, meas_axis_t As Integer


    ''' <summary>
    ''' Ordinals 0 to 11 select a lead in getOutputData and getOutputData_meas.
    ''' </summary>
    Public Enum ecg_derivations
        I = 0
        II
        III
        aVR
        aVL
        aVF
        V1
        V2
        V3
        V4
        V5
        V6
    End Enum

    ''' <summary>
    ''' ToArray returns a new array, so callers cannot alter the stored samples. A value outside the
    ''' enum returns Nothing, and the array is empty if extrae_ecg has not run.
    ''' </summary>
    Public Function getOutputData(canal As ecg_derivations) As Double()
        Select Case canal
            Case ecg_derivations.I
                Return der_i.ToArray
            Case ecg_derivations.II
                Return der_ii.ToArray
            Case ecg_derivations.III
                Return der_iii.ToArray
            Case ecg_derivations.aVR
                Return der_avr.ToArray
            Case ecg_derivations.aVL
                Return der_avl.ToArray
            Case ecg_derivations.aVF
                Return der_avf.ToArray
            Case ecg_derivations.V1
                Return der_v1.ToArray
            Case ecg_derivations.V2
                Return der_v2.ToArray
            Case ecg_derivations.V3
                Return der_v3.ToArray
            Case ecg_derivations.V4
                Return der_v4.ToArray
            Case ecg_derivations.V5
                Return der_v5.ToArray
            Case ecg_derivations.V6
                Return der_v6.ToArray
            Case Else
                Return Nothing
        End Select
    End Function
    ''' <summary>
    ''' Same selection, applied to the *_meas lists filled by extrae_ecg_meas.
    ''' </summary>
    Public Function getOutputData_meas(canal As ecg_derivations) As Double()
        Select Case canal
            Case ecg_derivations.I
                Return der_i_meas.ToArray
            Case ecg_derivations.II
                Return der_ii_meas.ToArray
            Case ecg_derivations.III
                Return der_iii_meas.ToArray
            Case ecg_derivations.aVR
                Return der_avr_meas.ToArray
            Case ecg_derivations.aVL
                Return der_avl_meas.ToArray
            Case ecg_derivations.aVF
                Return der_avf_meas.ToArray
            Case ecg_derivations.V1
                Return der_v1_meas.ToArray
            Case ecg_derivations.V2
                Return der_v2_meas.ToArray
            Case ecg_derivations.V3
                Return der_v3_meas.ToArray
            Case ecg_derivations.V4
                Return der_v4_meas.ToArray
            Case ecg_derivations.V5
                Return der_v5_meas.ToArray
            Case ecg_derivations.V6
                Return der_v6_meas.ToArray
            Case Else
                Return Nothing
        End Select
    End Function


    Public Sub extrae_ecg()

        ' BitConverter needs an array and an offset, so decoding works on an array snapshot of the
        ' list.
        Dim extracto_buffer() As Byte = ecg_data_buffer.ToArray
        'vaciar las listas
        der_i.Clear()
        der_ii.Clear()
        der_iii.Clear()
        der_avr.Clear()
        der_avl.Clear()
        der_avf.Clear()
        der_v1.Clear()
        der_v2.Clear()
        der_v3.Clear()
        der_v4.Clear()
        der_v5.Clear()
        der_v6.Clear()
        'recorrer el extracto
        Dim i As Integer = 0
        ' Stepping 16 bytes from 0 to Count - 1 visits one frame per pass. An empty buffer skips
        ' the loop and leaves every list empty.
        Do While i <= ecg_data_buffer.Count - 1
            ' Example: raw 1000 with adc_resolution 5 and magnification 2 gives 1000 * 0.8 * 0.005
            ' / 2 = 2.0.
            der_i.Add((BitConverter.ToInt16(extracto_buffer, i + 0) * CORRECCION_MANUAL * (ecg_description.adc_resolution / 1000.0)) / ecg_description.magnification)
            der_ii.Add((BitConverter.ToInt16(extracto_buffer, i + 2) * CORRECCION_MANUAL * (ecg_description.adc_resolution / 1000.0)) / ecg_description.magnification)
            der_v1.Add((BitConverter.ToInt16(extracto_buffer, i + 4) * CORRECCION_MANUAL * (ecg_description.adc_resolution / 1000.0)) / ecg_description.magnification)
            der_v2.Add((BitConverter.ToInt16(extracto_buffer, i + 6) * CORRECCION_MANUAL * (ecg_description.adc_resolution / 1000.0)) / ecg_description.magnification)
            der_v3.Add((BitConverter.ToInt16(extracto_buffer, i + 8) * CORRECCION_MANUAL * (ecg_description.adc_resolution / 1000.0)) / ecg_description.magnification)
            der_v4.Add((BitConverter.ToInt16(extracto_buffer, i + 10) * CORRECCION_MANUAL * (ecg_description.adc_resolution / 1000.0)) / ecg_description.magnification)
            der_v5.Add((BitConverter.ToInt16(extracto_buffer, i + 12) * CORRECCION_MANUAL * (ecg_description.adc_resolution / 1000.0)) / ecg_description.magnification)
            der_v6.Add((BitConverter.ToInt16(extracto_buffer, i + 14) * CORRECCION_MANUAL * (ecg_description.adc_resolution / 1000.0)) / ecg_description.magnification)
            'derivadas de miembros
            der_iii.Add(der_ii.Last - der_i.Last)
            der_avr.Add(der_iii.Last / 2 - der_ii.Last)
            der_avl.Add(der_i.Last - der_ii.Last / 2)
            der_avf.Add(der_iii.Last + der_i.Last / 2)
            i += 16
        Loop


    End Sub
    ''' <summary>
    ''' The record holds eight strips of 2400 bytes (1200 Int16 samples each) for I, II and V1 to
    ''' V6, placed one after another. A block of fiducial and measurement values follows from byte
    ''' 19200.
    ''' </summary>
    Public Sub extrae_ecg_meas()

        Dim extracto_buffer() As Byte = ecg_meas_data_buffer.ToArray
        'vaciar las listas
        der_i_meas.Clear()
        der_ii_meas.Clear()
        der_iii_meas.Clear()
        der_avr_meas.Clear()
        der_avl_meas.Clear()
        der_avf_meas.Clear()
        der_v1_meas.Clear()
        der_v2_meas.Clear()
        der_v3_meas.Clear()
        der_v4_meas.Clear()
        der_v5_meas.Clear()
        der_v6_meas.Clear()

        'recorrer el extracto
        Dim i As Double = 0
        Do While i <= 2399 'samples de la 1era tira de 10s. saltos de 2 en 2
            der_i_meas.Add((BitConverter.ToInt16(extracto_buffer, i) * CORRECCION_MANUAL * (ecg_description.adc_resolution / 1000.0)) / ecg_description.magnification)
            i += 2
        Loop
        i = 2400
        Do While i <= (4799)
            der_ii_meas.Add((BitConverter.ToInt16(extracto_buffer, i) * CORRECCION_MANUAL * (ecg_description.adc_resolution / 1000.0)) / ecg_description.magnification)
            i += 2
        Loop

        i = 4800
        Do While i <= (7200 - 2)
            'hay que adelantar 4 posiciones el buffer en esta tira, en RG600
            der_v1_meas.Add((BitConverter.ToInt16(extracto_buffer, i + 4) * CORRECCION_MANUAL * (ecg_description.adc_resolution / 1000.0)) / ecg_description.magnification)
            i += 2
        Loop
        i = 7200
        Do While i <= (9600 - 2)
            der_v2_meas.Add((BitConverter.ToInt16(extracto_buffer, i) * CORRECCION_MANUAL * (ecg_description.adc_resolution / 1000.0)) / ecg_description.magnification)
            i += 2
        Loop
        i = 9600
        Do While i <= (12000 - 2)
            der_v3_meas.Add((BitConverter.ToInt16(extracto_buffer, i) * CORRECCION_MANUAL * (ecg_description.adc_resolution / 1000.0)) / ecg_description.magnification)
            i += 2
        Loop
        i = 12000
        Do While i <= (14400 - 2)
            der_v4_meas.Add((BitConverter.ToInt16(extracto_buffer, i) * CORRECCION_MANUAL * (ecg_description.adc_resolution / 1000.0)) / ecg_description.magnification)
            i += 2
        Loop
        i = 14400
        Do While i <= (16800 - 2)
            der_v5_meas.Add((BitConverter.ToInt16(extracto_buffer, i) * CORRECCION_MANUAL * (ecg_description.adc_resolution / 1000.0)) / ecg_description.magnification)
            i += 2
        Loop
        i = 16800
        Do While i <= (19200 - 2)
            der_v6_meas.Add((BitConverter.ToInt16(extracto_buffer, i) * CORRECCION_MANUAL * (ecg_description.adc_resolution / 1000.0)) / ecg_description.magnification)
            i += 2
        Loop

        'derivadas de miembros
        For i = 0 To der_i_meas.Count - 1
            der_iii_meas.Add(der_ii_meas(i) - der_i_meas(i))
            der_avr_meas.Add(der_iii_meas(i) / 2 - der_ii_meas(i))
            der_avl_meas.Add(der_i_meas(i) - der_ii_meas(i) / 2)
            der_avf_meas.Add(der_iii_meas(i) + der_i_meas(i) / 2)
        Next



        'análisis
        Dim startindex As Integer
        '19200
        startindex = 19200 + 24
        meas_p_start = BitConverter.ToInt16(extracto_buffer, startindex)
        meas_p_end = BitConverter.ToInt16(extracto_buffer, startindex + 1 * 26)

        meas_qrs_start = BitConverter.ToInt16(extracto_buffer, startindex + 2 * 26)
        meas_qrs_end = BitConverter.ToInt16(extracto_buffer, startindex + 3 * 26)

        meas_t_start = BitConverter.ToInt16(extracto_buffer, startindex + 4 * 26)
        meas_t_end = BitConverter.ToInt16(extracto_buffer, startindex + 5 * 26)

        ' Measurement values sit at byte 19932 plus k * 2, so hr is at 19932 and axis_t at 19932 +
        ' 24 = 19956.
        startindex = 19200 + 732
        meas_hr = BitConverter.ToInt16(extracto_buffer, startindex + 0 * 2)

        meas_p = BitConverter.ToInt16(extracto_buffer, startindex + 1 * 2)
        meas_pr = BitConverter.ToInt16(extracto_buffer, startindex + 2 * 2)
        meas_qrs = BitConverter.ToInt16(extracto_buffer, startindex + 3 * 2)
        meas_qt = BitConverter.ToInt16(extracto_buffer, startindex + 4 * 2)
        meas_qtc = BitConverter.ToInt16(extracto_buffer, startindex + 5 * 2)

        meas_rv5 = BitConverter.ToInt16(extracto_buffer, startindex + 6 * 2)
        meas_rv6 = BitConverter.ToInt16(extracto_buffer, startindex + 7 * 2)
        meas_sv1 = BitConverter.ToInt16(extracto_buffer, startindex + 8 * 2)
        meas_sv2 = BitConverter.ToInt16(extracto_buffer, startindex + 9 * 2)

        meas_axis_p = BitConverter.ToInt16(extracto_buffer, startindex + 10 * 2)
        meas_axis_qrs = BitConverter.ToInt16(extracto_buffer, startindex + 11 * 2)
        meas_axis_t = BitConverter.ToInt16(extracto_buffer, startindex + 12 * 2)

    End Sub

    ''' <summary>
    ''' Built on demand from record_info. String.Format renders a Nothing nombre or number as an
    ''' empty string.
    ''' </summary>
    Public ReadOnly Property display_name As String
        Get
            Return String.Format("{0} - {1} - {2}", record_info.date_time, record_info.nombre, record_info.number)
        End Get
    End Property

    ''' <summary>
    ''' record_info fields raise no events, so callers must call this after changing them for bound
    ''' views to refresh display_name.
    ''' </summary>
    Public Sub registro_updated()
        NotifyPropertyChanged("display_name")
    End Sub

    ''' <summary>
    ''' These auto-properties raise no PropertyChanged, so code that changes them must refresh bound
    ''' views by other means.
    ''' </summary>
    Public Property nombre_paciente As String = ""
    Public Property diagnostico_profesional As String = ""
End Class
