''' <summary>
''' Records which ECG electrodes are connected, both as one Boolean per electrode and as a packed
''' UShort bitmask. The leads property converts between the two forms in both directions.
''' leads_string lists the electrodes that are set, for display.
''' </summary>
Public Class ecg_leads

    ''' <summary>
    ''' Each electrode has one bit. LA is bit 0 and RA is bit 1, which is the reverse of the field
    ''' order.
    ''' </summary>
    Private Enum masks

        RA = 2
        LA = 1
        RL = 4
        LL = 8
        V1 = 16
        V2 = 32
        V3 = 64
        V4 = 128
        V5 = 256
        V6 = 512
    End Enum

    Public RA As Boolean
    Public LA As Boolean
    Public RL As Boolean
    Public LL As Boolean

    Public V1 As Boolean
    Public V2 As Boolean
    Public V3 As Boolean
    Public V4 As Boolean
    Public V5 As Boolean
    Public V6 As Boolean

    ''' <summary>
    ''' Scratch value for the leads property, which overwrites it from the Boolean fields on every
    ''' read.
    ''' </summary>
    Private all As UShort

    Public Property leads() As UShort
        Get

            ' The mask is rebuilt from the flags on every read, so direct changes to the fields
            ' show up here. Example: with RA and V1 set, the result is 2 Or 16 = 18.
            all = 0
            all = all Or If(RA = True, CType(masks.RA, UShort), 0)
            all = all Or If(LA = True, CType(masks.LA, UShort), 0)
            all = all Or If(RL = True, CType(masks.RL, UShort), 0)
            all = all Or If(LL = True, CType(masks.LL, UShort), 0)

            all = all Or If(V1 = True, CType(masks.V1, UShort), 0)
            all = all Or If(V2 = True, CType(masks.V2, UShort), 0)
            all = all Or If(V3 = True, CType(masks.V3, UShort), 0)
            all = all Or If(V4 = True, CType(masks.V4, UShort), 0)
            all = all Or If(V5 = True, CType(masks.V5, UShort), 0)
            all = all Or If(V6 = True, CType(masks.V6, UShort), 0)
            Return all
        End Get
        Set(value As UShort)
            ' Bits above 512 match no mask and set no flag, so reading leads back returns only the
            ' ten known bits.
            all = value
            RA = If((((all)) And masks.RA) <> 0, True, False)
            LA = If((((all)) And masks.LA) <> 0, True, False)
            RL = If((((all)) And masks.RL) <> 0, True, False)
            LL = If((((all)) And masks.LL) <> 0, True, False)
            V1 = If((((all)) And masks.V1) <> 0, True, False)
            V2 = If((((all)) And masks.V2) <> 0, True, False)
            V3 = If((((all)) And masks.V3) <> 0, True, False)
            V4 = If((((all)) And masks.V4) <> 0, True, False)
            V5 = If((((all)) And masks.V5) <> 0, True, False)
            V6 = If((((all)) And masks.V6) <> 0, True, False)
        End Set
    End Property
    Public ReadOnly Property leads_string() As String
        Get
            ' Uses the fixed order RA, LA, RL, LL, V1 to V6, separated by a comma and a space.
            ' With nothing set the result is an empty string. Example: RA and V2 give "RA, V2".
            Dim val As String = ""
            val &= If(RA = True, If(val.Length > 0, ", RA", "RA"), "")
            val &= If(LA = True, If(val.Length > 0, ", LA", "LA"), "")
            val &= If(RL = True, If(val.Length > 0, ", RL", "RL"), "")
            val &= If(LL = True, If(val.Length > 0, ", LL", "LL"), "")
            val &= If(V1 = True, If(val.Length > 0, ", V1", "V1"), "")
            val &= If(V2 = True, If(val.Length > 0, ", V2", "V2"), "")
            val &= If(V3 = True, If(val.Length > 0, ", V3", "V3"), "")
            val &= If(V4 = True, If(val.Length > 0, ", V4", "V4"), "")
            val &= If(V5 = True, If(val.Length > 0, ", V5", "V5"), "")
            val &= If(V6 = True, If(val.Length > 0, ", V6", "V6"), "")
            Return val
        End Get
    End Property

End Class
