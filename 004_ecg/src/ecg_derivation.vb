''' <summary>
''' Names the standard ECG leads and the derived signal channels computed from them, and wraps one
''' value so it can be shown as display text. The enum splits into groups by base value, and
''' EnumValue holds one value per instance. Name and ToString pass the enum member's name to
''' loc.GetString and return its result.
''' </summary>
Public Class ecg_derivation
    ''' <summary>
    ''' The twelve standard leads take the values 0 to 11. Each derived group starts at a round
    ''' base, and its lead members follow in the same order. A member minus its base therefore gives
    ''' the standard lead: PAN_TOMPKINS_V1 is 100 + 6 = 106, matching V1 = 6.
    ''' </summary>
    Public Enum ecg_derivations
        I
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
        ' Derivadas calculadas
        ANALYSYS_BEGIN = 100
        ''' <summary>
        ''' ANALYSYS_BEGIN, PAN_TOMPKINS and PAN_TOMPKINS_I share the value 100, and Enum.ToString
        ''' on a shared value may return any of those names. The text looked up can therefore differ
        ''' from the member written in code. The same holds at 200 and 300.
        ''' </summary>
        PAN_TOMPKINS = 100
        PAN_TOMPKINS_I = 100
        PAN_TOMPKINS_II
        PAN_TOMPKINS_III
        PAN_TOMPKINS_aVR
        PAN_TOMPKINS_aVL
        PAN_TOMPKINS_aVF
        PAN_TOMPKINS_V1
        PAN_TOMPKINS_V2
        PAN_TOMPKINS_V3
        PAN_TOMPKINS_V4
        PAN_TOMPKINS_V5
        PAN_TOMPKINS_V6
        DERIVADA = 200
        DERIVADA_I = 200
        DERIVADA_II
        DERIVADA_III
        DERIVADA_aVR
        DERIVADA_aVL
        DERIVADA_aVF
        DERIVADA_V1
        DERIVADA_V2
        DERIVADA_V3
        DERIVADA_V4
        DERIVADA_V5
        DERIVADA_V6
        LYNN_DERIVADA = 300
        LYNN_DERIVADA_I = 300
        LYNN_DERIVADA_II
        LYNN_DERIVADA_III
        LYNN_DERIVADA_aVR
        LYNN_DERIVADA_aVL
        LYNN_DERIVADA_aVF
        LYNN_DERIVADA_V1
        LYNN_DERIVADA_V2
        LYNN_DERIVADA_V3
        LYNN_DERIVADA_V4
        LYNN_DERIVADA_V5
        LYNN_DERIVADA_V6
        ' Derivadas de debug
        DEBUG_BEGIN = 1000
        ''' <summary>
        ''' Follows DEBUG_BEGIN, so its value is 1001.
        ''' </summary>
        DEBUG_R_SIGNALING
    End Enum
    ' EnumValue
    Private _EnumValue As ecg_derivations = ecg_derivations.I
    Public Property EnumValue As ecg_derivations
        Get
            Return _EnumValue
        End Get
        Set(value As ecg_derivations)
            _EnumValue = value
        End Set
    End Property
    ' Propiedades estáticas

    Public Shared ecg_derivation_i As ecg_derivation = New ecg_derivation(ecg_derivations.I)
    ''' <summary>
    ''' One shared instance per standard lead, created when the type is first used. All callers get
    ''' the same object, so changing EnumValue on one changes it for every user.
    ''' </summary>
    Public Shared ecg_derivation_ii As ecg_derivation = New ecg_derivation(ecg_derivations.II)
    Public Shared ecg_derivation_iii As ecg_derivation = New ecg_derivation(ecg_derivations.III)
    Public Shared ecg_derivation_avr As ecg_derivation = New ecg_derivation(ecg_derivations.aVR)
    Public Shared ecg_derivation_avl As ecg_derivation = New ecg_derivation(ecg_derivations.aVL)
    Public Shared ecg_derivation_avf As ecg_derivation = New ecg_derivation(ecg_derivations.aVF)
    Public Shared ecg_derivation_v1 As ecg_derivation = New ecg_derivation(ecg_derivations.V1)
    Public Shared ecg_derivation_v2 As ecg_derivation = New ecg_derivation(ecg_derivations.V2)
    Public Shared ecg_derivation_v3 As ecg_derivation = New ecg_derivation(ecg_derivations.V3)
    Public Shared ecg_derivation_v4 As ecg_derivation = New ecg_derivation(ecg_derivations.V4)
    Public Shared ecg_derivation_v5 As ecg_derivation = New ecg_derivation(ecg_derivations.V5)
    Public Shared ecg_derivation_v6 As ecg_derivation = New ecg_derivation(ecg_derivations.V6)
    ''' <summary>
    ''' Gives the display text for a value without creating an instance.
    ''' </summary>
    Public Shared ReadOnly Property Name(derivation As ecg_derivations) As String
        Get
            Return loc.GetString(derivation.ToString())
        End Get
    End Property

    Public Sub New(derivation As ecg_derivations)
        ' Contructor con parámetro y por defecto
        Me.EnumValue = derivation

    End Sub

    Public ReadOnly Property Name As String
        Get
            Return loc.GetString(EnumValue.ToString())
        End Get
    End Property

    ''' <summary>
    ''' Returns Name, so lists and bound controls show that text instead of the type name.
    ''' </summary>
    Overrides Function ToString() As String

        Return Name
    End Function
End Class
