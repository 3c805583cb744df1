''' <summary>
''' Holds public fields describing an ECG record: size, length in seconds, sampling frequency, ADC
''' resolution and magnification.
''' </summary>
Public Class ecg_description

    Public total_record_size As UInt32 = 0
    Public record_len_seconds As UInt16 = 0
    Public sampling_freq As UInt16 = 0

    Public adc_resolution_bits As Byte
    Public Enum ADC_RESOLUTION_ENUM As Byte
        UNDEFINED = 0
    End Enum

    Public adc_resolution As UInt32
    Public magnification As UInt16

End Class
