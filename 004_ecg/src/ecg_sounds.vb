Public Class ecg_sounds

    ''' <summary>
    ''' Builds the tone once and keeps it in output, rewound to the start, so it can be replayed
    ''' without being generated again.
    ''' </summary>
    Public Class BeepFile

        Public output As System.IO.MemoryStream
        Private bw As System.IO.BinaryWriter

        ''' <summary>
        ''' Genera en memoria un archivo WAV estereo con un tono
        ''' </summary>
        ''' <param name="Amplitude">Amplitud del sonido (1 a 100)</param>
        ''' <param name="Frequency">Frecuencia del sonido (Hz)</param>
        ''' <param name="msegDuracion">Duracion del sonido (mseg)</param>
        Sub New(ByVal Amplitude As Byte,
                ByVal Frequency As Integer,
                ByVal msegDuracion As Integer)
            If Amplitude > 100 Then Amplitude = 100

            ' At amplitude 100 this is 32767, the largest Short value. The envelope below only
            ' climbs to a quarter of it, about 8192, so the Short conversion cannot overflow.
            Dim Volume As Double = ((Amplitude * 32768) / 100) - 1
            Dim level As Double
            Dim increment As Double = 2 * System.Math.PI * Frequency / 44100
            ' At 44100 samples per second, 100 ms gives 4410 samples and 17640 data bytes (2
            ' channels x 2 bytes). msegDuracion must stay below about 4,869,000 so the product
            ' fits an Integer.
            Dim SamplesOnDuration As Integer = (441 * msegDuracion) \ 10
            Dim DataSize As Integer = SamplesOnDuration * 4
            ' Eleven 4-byte integers make up the 44 header bytes counted in the stream capacity.
            ' The size entries depend on DataSize.
            Dim FileData() As Integer = {1179011410, 36 + DataSize, 1163280727, 544501094, _
                                        16, 131073, 44100, 176400, 1048580, 1635017060, DataSize}
            output = New System.IO.MemoryStream(44 + DataSize)
            bw = New System.IO.BinaryWriter(output)
            For i As Integer = 0 To FileData.Length - 1
                bw.Write(FileData(i))
            Next
            For i As Integer = 0 To SamplesOnDuration - 1
                Dim SoundByte As Short
                ' Linear rise over the first quarter and fall over the last quarter; the middle
                ' half keeps a constant level.
                Select Case i
                    Case Is < SamplesOnDuration / 4
                        level += (Volume / SamplesOnDuration)
                    Case Is > (3 * SamplesOnDuration) / 4
                        level -= (Volume / SamplesOnDuration)
                End Select
                SoundByte = level * System.Math.Sin(increment * i)
                'Cada muestra son 2 bytes: La primera va al canal de la izquierda,
                'la segunda al canal de la derecha
                bw.Write(SoundByte)
                bw.Write(SoundByte)
            Next
            bw.Flush()
            ' Rewinds so a player reads from the header.
            output.Seek(0, System.IO.SeekOrigin.Begin)
        End Sub

    End Class

    ''' <summary>
    ''' Created once, on first use of the class: amplitude 100, 3000 Hz, 100 ms.
    ''' </summary>
    Public Shared beep3000Hz100mseg As New BeepFile(100, 3000, 100)

    Sub New()

    End Sub

    Shared Sub Beep(ByRef MS As IO.MemoryStream)
        ' Rewinds first because an earlier play may already have read the stream.
        MS.Seek(0, IO.SeekOrigin.Begin)
        ' PlaySync blocks the calling thread until the tone ends.
        Using playlocal As New System.Media.SoundPlayer(MS)
            playlocal.PlaySync()
        End Using
    End Sub


    ''' <summary>
    ''' Same tone as BeepFile, but generated on every call and discarded after playing.
    ''' </summary>
    Shared Sub Beep(ByVal Amplitude As Byte, _
                    ByVal Frequency As Integer, _
                    ByVal msegDuracion As Integer)
        'Genera un tono por los altavoces
        'Argumentos
        ' Amplitude     Amplitud del sonido (from 1 through the 100)
        ' Frequency     Frecuencia del sonido (Hz)
        ' Mseg          Duracion del sonido (Mseg)
        'frequency must be at least 15 Hz.
        If Amplitude > 100 Then Amplitude = 100

        Dim Volume As Double = ((Amplitude * 32768) / 100) - 1
        Dim level As Double
        Dim increment As Double = 2 * System.Math.PI * Frequency / 44100
        Dim SamplesOnDuration As Integer = (441 * msegDuracion) \ 10
        Dim DataSize As Integer = SamplesOnDuration * 4
        Dim FileData() As Integer = {1179011410, 36 + DataSize, 1163280727, 544501094, _
                                    16, 131073, 44100, 176400, 1048580, 1635017060, DataSize}

        Using output As New IO.MemoryStream(44 + DataSize)
            Using bw As New IO.BinaryWriter(output)
                For i As Integer = 0 To FileData.Length - 1
                    bw.Write(FileData(i))
                Next
                For i As Integer = 0 To SamplesOnDuration - 1
                    Dim SoundByte As Short
                    Select Case i
                        Case Is < SamplesOnDuration / 4
                            level += (Volume / SamplesOnDuration)
                        Case Is > (3 * SamplesOnDuration) / 4
                            level -= (Volume / SamplesOnDuration)
                    End Select
                    SoundByte = level * System.Math.Sin(increment * i)
                    'Cada muestra son 2 bytes: La primera va al canal de la izquierda,
                    'la segunda al canal de la derecha
                    bw.Write(SoundByte)
                    bw.Write(SoundByte)
                Next
                bw.Flush()
                output.Seek(0, IO.SeekOrigin.Begin)
                'Execute the sound.
                Using playlocal As New System.Media.SoundPlayer(output)
                    playlocal.PlaySync()
                End Using
            End Using
        End Using
    End Sub
End Class
