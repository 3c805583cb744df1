Imports rg600
Imports rg600.objectXmlSerializer

Public Class rg600_tests

    ' applicationConfig cannot be read back as XML here: its idioma setter reaches module_main,
    ' whose MainWindow field does not load under Mono. This plain type stands in for it.
    <Serializable>
    Public Class saved_settings
        ''' <summary>
        ''' The settings type has a property and a public field, so one round trip checks that both
        ''' kinds of member come back, in the Document and the Binary format alike.
        ''' </summary>
        Public Property serial_port As String
        Public speed As Integer
    End Class

    <Theory>
    <InlineData(SerializedFormat.Document)>
    <InlineData(SerializedFormat.Binary)>
    Public Sub serializer_round_trip(format As SerializedFormat)
        Dim path = IO.Path.GetTempFileName()
        ObjectXMLSerializer(Of saved_settings).Save(New saved_settings With {.serial_port = "COM7", .speed = 25}, path, format)
        Dim back = ObjectXMLSerializer(Of saved_settings).Load(path, format)
        ' The temp file is deleted before the assertions, so a failed assertion does not leave it
        ' behind.
        IO.File.Delete(path)
        Assert.Equal("COM7", back.serial_port)
        Assert.Equal(25, back.speed)
    End Sub

    Private Shared Sub put(buffer As Byte(), offset As Integer, value As Short)
        ' BitConverter writes the value's two bytes at the offset in the host's byte order.
        BitConverter.GetBytes(value).CopyTo(buffer, offset)
    End Sub

    ' adc_resolution 5 and magnification 2 make one raw unit 0.8 * 0.005 / 2 = 0.002 mV.
    Private Shared Function new_registro() As registro
        Dim r As New registro
        r.ecg_description.adc_resolution = 5
        r.ecg_description.magnification = 2
        Return r
    End Function

    <Fact>
    Public Sub extrae_ecg_decodes_leads_and_derives_limb_leads()
        Dim r = new_registro()
        ' The 32 bytes hold two 16-byte frames of eight leads each, so each lead gets two samples,
        ' and the first frame stays all zero.
        Dim frame(31) As Byte
        ' Second frame: I, II, V1..V6 = 1000, 1500, 100..600.
        put(frame, 16, 1000)
        put(frame, 18, 1500)
        For k = 0 To 5
            put(frame, 20 + k * 2, CShort(100 * (k + 1)))
        Next
        r.ecg_data_buffer.AddRange(frame)
        r.extrae_ecg()

        Assert.Equal(2, r.der_i.Count)
        ' An all-zero frame decodes to 0 mV, and 1000 raw units times 0.002 gives 2.0 mV.
        Assert.Equal(0.0, r.der_i(0), 9)
        Assert.Equal(2.0, r.der_i(1), 9)
        Assert.Equal(3.0, r.der_ii(1), 9)
        Assert.Equal(0.2, r.der_v1(1), 9)
        Assert.Equal(1.2, r.der_v6(1), 9)
        ' The derived leads come from the decoded I = 2.0 and II = 3.0: III = II − I = 1.0, aVR =
        ' −(I + II) / 2 = −2.5, aVL = I − II / 2 = 0.5 and aVF = II − I / 2 = 2.0.
        Assert.Equal(1.0, r.der_iii(1), 9)
        Assert.Equal(-2.5, r.der_avr(1), 9)
        Assert.Equal(0.5, r.der_avl(1), 9)
        Assert.Equal(2.0, r.der_avf(1), 9)
    End Sub

    <Fact>
    Public Sub extrae_ecg_meas_decodes_strips_and_measurements()
        Dim r = new_registro()
        ' The 19958 bytes are eight strips of 1200 two-byte samples (2400 bytes each, 19200 in
        ' all), followed by the measurement fields.
        Dim buffer(19957) As Byte
        ' Block b (I, II, V1..V6) holds 1000 * (b + 1) + sample index.
        For b = 0 To 7
            For s = 0 To 1199
                put(buffer, b * 2400 + s * 2, CShort(1000 * (b + 1) + s))
            Next
        Next
        For k = 0 To 5
            ' Six wave boundaries, 26 bytes apart from offset 19224, expected back as 10 to 15.
            put(buffer, 19224 + k * 26, CShort(10 + k))
        Next
        For k = 0 To 12
            ' Thirteen values from offset 19932 end exactly at the buffer's last byte, 19957.
            put(buffer, 19932 + k * 2, CShort(100 + k))
        Next
        r.ecg_meas_data_buffer.AddRange(buffer)
        r.extrae_ecg_meas()

        Assert.Equal(1200, r.der_i_meas.Count)
        Assert.Equal(1200, r.der_avf_meas.Count)
        Assert.Equal(2.0, r.der_i_meas(0), 9)
        ' Sample 1 of the II block is 2001 raw units, and 2001 × 0.002 gives 4.002.
        Assert.Equal(4.002, r.der_ii_meas(1), 9)
        ' The V1 strip is read 4 bytes (2 samples) ahead.
        Assert.Equal(6.004, r.der_v1_meas(0), 9)
        Assert.Equal(16.0, r.der_v6_meas(0), 9)
        ' With I = 2.0 and II = 4.0 at sample 0, III = 2.0, aVR = −3.0, aVL = 0.0 and aVF = 3.0.
        Assert.Equal(2.0, r.der_iii_meas(0), 9)
        Assert.Equal(-3.0, r.der_avr_meas(0), 9)
        Assert.Equal(0.0, r.der_avl_meas(0), 9)
        Assert.Equal(3.0, r.der_avf_meas(0), 9)

        Assert.Equal({10, 11, 12, 13, 14, 15}, {r.meas_p_start, r.meas_p_end, r.meas_qrs_start, r.meas_qrs_end, r.meas_t_start, r.meas_t_end})
        Assert.Equal({100, 101, 102, 103, 104, 105, 106, 107, 108, 109, 110, 111, 112},
                     {r.meas_hr, r.meas_p, r.meas_pr, r.meas_qrs, r.meas_qt, r.meas_qtc, r.meas_rv5, r.meas_rv6,
                      r.meas_sv1, r.meas_sv2, r.meas_axis_p, r.meas_axis_qrs, r.meas_axis_t})
    End Sub

    <Theory>
    <InlineData("es", "Archivos de texto (*.txt)|*.txt|Todos los archivos (*.*)|*.*")>
    <InlineData("en", "Text files (*.txt)|*.txt|All files (*.*)|*.*")>
    Public Sub strings_are_embedded_as_rg600_strings(culture As String, expected As String)
        ' The resources must be reachable under the base name rg600.strings in the assembly that
        ' holds registro, with an "es" and an "en" version.
        Dim manager As New Resources.ResourceManager("rg600.strings", GetType(registro).Assembly)
        Assert.Equal(expected, manager.GetString("txt_files_filter", Globalization.CultureInfo.GetCultureInfo(culture)))
    End Sub

    <Fact>
    Public Sub language_lists_follow_the_chosen_ui_language()
        Dim hilo = Threading.Thread.CurrentThread
        Dim cultura = hilo.CurrentCulture, culturaUI = hilo.CurrentUICulture
        Try
            ' Formatting stays Spanish while the program's language is English.
            hilo.CurrentCulture = Globalization.CultureInfo.GetCultureInfo("es-ES")
            Dim loc As New Localizer("rg600.strings", GetType(registro).Assembly)
            loc.cambiarIdioma("en")
            Dim ingles = "Text files (*.txt)|*.txt|All files (*.*)|*.*"
            ' The English text while CurrentCulture is es-ES shows the lookup follows the chosen
            ' UI language, not the formatting culture.
            Assert.Equal(ingles, loc.GetString("txt_files_filter"))
            Assert.Contains(ingles, loc.GetStringsValues())
            Assert.Contains(New KeyValuePair(Of String, String)("txt_files_filter", ingles), loc.GetStringsKeysAndValues())
        Finally
            ' Restoring both thread cultures and clearing the process default UI culture keeps
            ' these culture settings from carrying over into later tests.
            hilo.CurrentCulture = cultura
            hilo.CurrentUICulture = culturaUI
            Globalization.CultureInfo.DefaultThreadCurrentUICulture = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub observableDictionary_keeps_the_dictionary_contract()
        Dim d As New observableDictionary(Of String, Integer)
        Dim eventos As New List(Of String)
        AddHandler d.CollectionChanged, Sub(sender, e) eventos.Add(e.Action.ToString)
        d.Item("a") = 1   ' a new key through the indexer is added
        d.Add("a", 2)     ' an existing key is replaced, once
        d.Remove("b")     ' a missing key removes nothing
        ' A pair whose value differs from the stored one is not removed, returns False and raises
        ' no event.
        Assert.False(d.Remove(New KeyValuePair(Of String, Integer)("a", 1)))
        Assert.Equal(2, d.Item("a"))
        Assert.True(d.Remove(New KeyValuePair(Of String, Integer)("a", 2)))
        ' Only the add, the single replace and the matching removal raise events; both failed
        ' removals raise none.
        Assert.Equal({"Add", "Replace", "Remove"}, eventos)
    End Sub

    <Theory>
    <InlineData(ecg_settings.GAIN_ENUM._2_5MM_MV, ecg.ecg_gain.ecg_gains.ECG_GAIN_X0_25)>
    <InlineData(ecg_settings.GAIN_ENUM._5MM_MV, ecg.ecg_gain.ecg_gains.ECG_GAIN_X0_5)>
    <InlineData(ecg_settings.GAIN_ENUM._10MM_MV, ecg.ecg_gain.ecg_gains.ECG_GAIN_X1)>
    <InlineData(ecg_settings.GAIN_ENUM._20MM_MV, ecg.ecg_gain.ecg_gains.ECG_GAIN_X2)>
    <InlineData(ecg_settings.GAIN_ENUM.UNDEFINED, ecg.ecg_gain.ecg_gains.ECG_GAIN_X1)>
    Public Sub ecg_gain_maps_device_gain(gain As ecg_settings.GAIN_ENUM, expected As ecg.ecg_gain.ecg_gains)
        ' Each device gain maps to one display gain, and UNDEFINED falls back to the ×1 gain.
        Assert.Equal(expected, New ecg_settings With {.gain = gain}.ecg_gain)
    End Sub

End Class
