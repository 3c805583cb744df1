' Wraps one of the ECG display layouts in an object whose text comes from the localized string
' table. Each instance holds one ecg_presentations value, stored by the constructor through
' EnumValue. Name uses the member's identifier as a resource key for loc.GetString, which returns
' the identifier itself when no entry exists. ToString returns Name, so formatting an instance
' shows the translated text.
Imports system.Linq
Public Class ecg_presentation
    ''' <summary>
    ''' Tipos de presentaciones posibles para el ECG
    ''' </summary>
    ''' 
    Public Enum ecg_presentations
        ''' <summary>
        ''' Members take implicit values 0 to 19 in declaration order (ECG_PRESENTATION_I is 0,
        ''' ECG_PRESENTATION_6x1__V1_V6 is 19), so inserting a member renumbers every one after it;
        ''' renaming a member changes its localization key.
        ''' </summary>
        ECG_PRESENTATION_I              'Derivadas
        ECG_PRESENTATION_II
        ECG_PRESENTATION_III
        ECG_PRESENTATION_AVR
        ECG_PRESENTATION_AVL
        ECG_PRESENTATION_AVF
        ECG_PRESENTATION_V1
        ECG_PRESENTATION_V2
        ECG_PRESENTATION_V3
        ECG_PRESENTATION_V4
        ECG_PRESENTATION_V5
        ECG_PRESENTATION_V6
        ECG_PRESENTATION_I_V6           'Derivadas multiples
        ECG_PRESENTATION_I_AVF_V1_V6    'multiples canales de la misma derivada
        ECG_PRESENTATION_I_III
        ECG_PRESENTATION_AVR_AVF
        ECG_PRESENTATION_I_III_AVR_AVF
        ECG_PRESENTATION_3x4            'Tipo de presentacion estandar 3 filas x4 canales
        ECG_PRESENTATION_6x1            '1 columna x 6 filas: I, II, III, aVR, aVL, aVF
        ECG_PRESENTATION_6x1__V1_V6     '1 columna x 6 filas: V1 a V6
    End Enum

    ''' <summary>
    ''' The initializer runs before the constructor body, and the only constructor always overwrites
    ''' this default with its argument.
    ''' </summary>
    Private Shadows _EnumValue As ecg_presentations = ecg_presentations.ECG_PRESENTATION_I_AVF_V1_V6       'Almacena el valor de la enumeracion
    ''' <summary>
    ''' Ready-made instances exist for the single and combined lead layouts but not for 3x4, 6x1 or
    ''' 6x1__V1_V6. They are shared mutable objects, so setting EnumValue on one changes it for
    ''' every caller holding it.
    ''' </summary>
    Public Shared ecg_presentation_i As New ecg_presentation(ecg_presentations.ECG_PRESENTATION_I)
    Public Shared ecg_presentation_ii As New ecg_presentation(ecg_presentations.ECG_PRESENTATION_II)
    Public Shared ecg_presentation_iii As New ecg_presentation(ecg_presentations.ECG_PRESENTATION_III)
    Public Shared ecg_presentation_avr As New ecg_presentation(ecg_presentations.ECG_PRESENTATION_AVR)
    Public Shared ecg_presentation_avl As New ecg_presentation(ecg_presentations.ECG_PRESENTATION_AVL)
    Public Shared ecg_presentation_avf As New ecg_presentation(ecg_presentations.ECG_PRESENTATION_AVF)

    Public Shared ecg_presentation_v1 As New ecg_presentation(ecg_presentations.ECG_PRESENTATION_V1)
    Public Shared ecg_presentation_v2 As New ecg_presentation(ecg_presentations.ECG_PRESENTATION_V2)
    Public Shared ecg_presentation_v3 As New ecg_presentation(ecg_presentations.ECG_PRESENTATION_V3)
    Public Shared ecg_presentation_v4 As New ecg_presentation(ecg_presentations.ECG_PRESENTATION_V4)
    Public Shared ecg_presentation_v5 As New ecg_presentation(ecg_presentations.ECG_PRESENTATION_V5)
    Public Shared ecg_presentation_v6 As New ecg_presentation(ecg_presentations.ECG_PRESENTATION_V6)

    Public Shared ecg_presentation_i_iii As New ecg_presentation(ecg_presentations.ECG_PRESENTATION_I_III)
    Public Shared ecg_presentation_avr_avf As New ecg_presentation(ecg_presentations.ECG_PRESENTATION_AVR_AVF)
    Public Shared ecg_presentation_i_iii_avr_avf As New ecg_presentation(ecg_presentations.ECG_PRESENTATION_I_III_AVR_AVF)
    Public Shared ecg_presentation_i_v6 As New ecg_presentation(ecg_presentations.ECG_PRESENTATION_I_V6)
    Public Shared ecg_presentation_i_avf_v1_v6 As New ecg_presentation(ecg_presentations.ECG_PRESENTATION_I_AVF_V1_V6)

    Sub New(presentation As ecg_presentations)
        Me.EnumValue = presentation
    End Sub


    Public Property EnumValue As ecg_presentations
        Get
            Return Me._EnumValue
        End Get

        Set(value As ecg_presentations)
            Me._EnumValue = value
        End Set

    End Property

    ''' <summary>
    ''' The shared form gives the translated label without an instance: Name(ECG_PRESENTATION_3x4)
    ''' looks up the key "ECG_PRESENTATION_3x4" and returns that same text if the table has no
    ''' entry.
    ''' </summary>
    Public Shared ReadOnly Property Name(presentation As ecg_presentations) As String
        Get
            Return loc.GetString(presentation.ToString)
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
