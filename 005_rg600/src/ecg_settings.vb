''' <summary>
''' Holds the acquisition settings of one recording as byte-coded enum fields. Each field starts at
''' UNDEFINED (0) until a code is assigned. Only the gain is translated here: ecg_gain maps the four
''' gain codes onto ecg.ecg_gain.ecg_gains, so 2.5 mm/mV gives X0_25, 5 gives X0_5, 10 gives X1 and
''' 20 gives X2. Any other byte, including UNDEFINED or a value outside the enum, falls to Case Else
''' and also yields X1. The filter fields are only stored in this class; nothing here interprets
''' them.
''' </summary>
Public Class ecg_settings

    Public gain As GAIN_ENUM = GAIN_ENUM.UNDEFINED
    Public baseline_filter As BASELINE_FILTER_ENUM = BASELINE_FILTER_ENUM.UNDEFINED
    Public emg_fiter As EMG_FILTER_ENUM = EMG_FILTER_ENUM.UNDEFINED
    Public lowpass_filter As LOWPASS_FILTER_ENUM = LOWPASS_FILTER_ENUM.UNDEFINED
    Public notch_filter_enabled As NOTCH_FILTER_ENABLED_ENUM = NOTCH_FILTER_ENABLED_ENUM.UNDEFINED
    Public notch_filter_frequency As NOTCH_FILTER_FREQUENCY_ENUM = NOTCH_FILTER_FREQUENCY_ENUM.UNDEFINED

    Public Enum GAIN_ENUM As Byte
        UNDEFINED = 0
        _2_5MM_MV = &HA
        _5MM_MV = &HB
        _10MM_MV = &HC
        _20MM_MV = &HD
    End Enum

    Public Enum BASELINE_FILTER_ENUM As Byte
        UNDEFINED = 0
        _0_05 = &H14
        _0_15 = &H15
        _0_25 = &H16
        _0_5 = &H17
    End Enum
    Public Enum EMG_FILTER_ENUM As Byte
        UNDEFINED = 0
        _NO_FILTER = 30
        _35 = 31
        _45 = 32
    End Enum
    Public Enum LOWPASS_FILTER_ENUM As Byte
        UNDEFINED = 0
        _75 = 40
        _100 = 41
        _150 = 42
    End Enum
    Public Enum NOTCH_FILTER_ENABLED_ENUM As Byte
        UNDEFINED = 0
        DISABLED = 71
        ENABLED = 72
    End Enum
    Public Enum NOTCH_FILTER_FREQUENCY_ENUM As Byte
        UNDEFINED = 0
    End Enum

    Public ReadOnly Property ecg_gain() As ecg.ecg_gain.ecg_gains
        Get
            Select Case gain
                Case GAIN_ENUM._2_5MM_MV
                    Return ecg.ecg_gain.ecg_gains.ECG_GAIN_X0_25
                Case GAIN_ENUM._5MM_MV
                    Return ecg.ecg_gain.ecg_gains.ECG_GAIN_X0_5
                Case GAIN_ENUM._10MM_MV
                    Return ecg.ecg_gain.ecg_gains.ECG_GAIN_X1
                Case GAIN_ENUM._20MM_MV
                    Return ecg.ecg_gain.ecg_gains.ECG_GAIN_X2
                Case Else
                    'si no está definido, devuelve 10mm/mV
                    Return ecg.ecg_gain.ecg_gains.ECG_GAIN_X1
            End Select
        End Get
    End Property
End Class
