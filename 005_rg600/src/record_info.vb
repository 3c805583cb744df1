''' <summary>
''' Identifies one stored recording by timestamp, number and name strings, plus lead type and lead
''' count codes that stay UNDEFINED until assigned.
''' </summary>
Public Class record_info
    Public date_time As DateTime
    Public number As String
    Public nombre As String

    Public lead_type As LEAD_TYPE_ENUM = LEAD_TYPE_ENUM.UNDEFINED
    Public lead_count As LEAD_COUNT_ENUM = LEAD_COUNT_ENUM.UNDEFINED

    Public Enum LEAD_COUNT_ENUM As Byte
        UNDEFINED = 0
    End Enum
    Public Enum LEAD_TYPE_ENUM As Byte
        UNDEFINED = 0
        STANDARD = &H1
        CABRERA = &H3
    End Enum

End Class
