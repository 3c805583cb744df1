''' <summary>
''' Wraps one of six ECG paper speeds as an object that can report its numeric value and a localized
''' label. The constructor stores the enum through EnumValue. GetValue maps a member to the number
''' in its name, for example ECG_SPEED_12_5MM to 12.5. Name uses the member identifier as a key for
''' loc.GetString, which falls back to the identifier itself, and ToString returns Name.
''' </summary>
Public Class ecg_speed
    ''' <summary>
    ''' Tipos de velocidades del ECG
    ''' </summary>
    ''' 
    Public Enum ecg_speeds
        ECG_SPEED_12_5MM
        ECG_SPEED_25MM
        ECG_SPEED_50MM
        ECG_SPEED_100MM
        ECG_SPEED_200MM
        ECG_SPEED_500MM
    End Enum

    Private Shadows _EnumValue As ecg_speeds = ecg_speeds.ECG_SPEED_12_5MM       'Almacena el valor de la enumeracion
    Public Shared ecg_speed_12_5mm As New ecg_speed(ecg_speeds.ECG_SPEED_12_5MM)
    Public Shared ecg_speed_25mm As New ecg_speed(ecg_speeds.ECG_SPEED_25MM)
    Public Shared ecg_speed_50mm As New ecg_speed(ecg_speeds.ECG_SPEED_50MM)
    Public Shared ecg_speed_100mm As New ecg_speed(ecg_speeds.ECG_SPEED_100MM)
    Public Shared ecg_speed_200mm As New ecg_speed(ecg_speeds.ECG_SPEED_200MM)
    Public Shared ecg_speed_500mm As New ecg_speed(ecg_speeds.ECG_SPEED_500MM)

    Sub New(speed As ecg_speeds)
        Me.EnumValue = speed
    End Sub


    Public Property EnumValue As ecg_speeds
        Get
            Return Me._EnumValue
        End Get

        Set(value As ecg_speeds)
            Me._EnumValue = value
        End Set

    End Property

    ''' <summary>
    ''' There is no Case Else, so a value outside the six members falls through and the property
    ''' returns Single's default of 0; for example, CType(6, ecg_speeds) gives 0.
    ''' </summary>
    Public Shared ReadOnly Property GetValue(speed As ecg_speeds) As Single
        Get
            Select Case speed
                Case Is = ecg_speeds.ECG_SPEED_12_5MM : Return 12.5
                Case Is = ecg_speeds.ECG_SPEED_25MM : Return 25
                Case Is = ecg_speeds.ECG_SPEED_50MM : Return 50
                Case Is = ecg_speeds.ECG_SPEED_100MM : Return 100
                Case Is = ecg_speeds.ECG_SPEED_200MM : Return 200
                Case Is = ecg_speeds.ECG_SPEED_500MM : Return 500
            End Select
        End Get
    End Property

    Public Shared ReadOnly Property Name(speed As ecg_speeds) As String
        Get
            Return loc.GetString(speed.ToString)
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return loc.GetString(Me.EnumValue.ToString)
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Me.Name
    End Function


End Class
