''' <summary>
''' Lists the channel gain steps and converts each step to its numeric multiplier, with names for
''' display. GetValue does the conversion, EnumValue holds one step per instance, and shared
''' instances cover all five steps.
''' </summary>
Public Class ecg_gain
    ''' <summary>
    ''' Enumerador de escala de ganancia de canal
    ''' </summary>
    ''' <remarks>Los valores están siempre positivos (máximo 4 pues necesitamos dos metodos de entrada para los valores negativos (individual y total))</remarks>
    Public Enum ecg_gains
        ECG_GAIN_X0_25 = 0
        ECG_GAIN_X0_5 = 1
        ECG_GAIN_X1 = 2
        ECG_GAIN_X2 = 3
        ECG_GAIN_X4 = 4
    End Enum
    ''' <summary>
    ''' Maps a step to its multiplier, for example ECG_GAIN_X2 to 2. A number outside 0 to 4 matches
    ''' no case and returns 0. ecg_channel.calc_height_mV divides by this result, so such a value
    ''' gives an infinite height.
    ''' </summary>
    Public Shared ReadOnly Property GetValue(gain As ecg_gains) As Single
        Get
            Dim val As Single
            Select Case gain
                Case ecg_gains.ECG_GAIN_X0_25
                    val = 0.25
                Case ecg_gains.ECG_GAIN_X0_5
                    val = 0.5
                Case ecg_gains.ECG_GAIN_X1
                    val = 1.0
                Case ecg_gains.ECG_GAIN_X2
                    val = 2
                Case ecg_gains.ECG_GAIN_X4
                    val = 4
            End Select
            Return val
        End Get
    End Property

    ' EnumValue
    Private _EnumValue As ecg_gains = ecg_gains.ECG_GAIN_X1
    Public Property EnumValue As ecg_gains
        Get
            Return _EnumValue
        End Get
        Set(value As ecg_gains)
            _EnumValue = value
        End Set
    End Property

    ' Propiedades estáticas
    Public Shared ecg_gain_x0_25 As ecg_gain = New ecg_gain(ecg_gains.ECG_GAIN_X0_25)
    ''' <summary>
    ''' Shared instances, one per step, created at type initialization and shared by all callers.
    ''' </summary>
    Public Shared ecg_gain_x0_5 As ecg_gain = New ecg_gain(ecg_gains.ECG_GAIN_X0_5)
    Public Shared ecg_gain_x1 As ecg_gain = New ecg_gain(ecg_gains.ECG_GAIN_X1)
    Public Shared ecg_gain_x2 As ecg_gain = New ecg_gain(ecg_gains.ECG_GAIN_X2)
    Public Shared ecg_gain_x4 As ecg_gain = New ecg_gain(ecg_gains.ECG_GAIN_X4)
    Public Shared ReadOnly Property Name(gain As ecg_gains) As String
        Get
            Return loc.GetString(gain.ToString())
        End Get
    End Property

    Public Sub New(gain As ecg_gains)
        ' Contructor con parámetro y por defecto
        Me.EnumValue = gain

    End Sub
    Public ReadOnly Property Name As String
        Get
            Return loc.GetString(EnumValue.ToString())
        End Get
    End Property

    ''' <summary>
    ''' Returns Name rather than the type name.
    ''' </summary>
    Overrides Function ToString() As String
        Return Name
    End Function

End Class
