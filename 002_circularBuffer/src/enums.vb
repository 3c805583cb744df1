''' <summary>
''' Result codes for curve drawing, plus the horizontal and vertical scaling modes that escalar
''' switches on.
''' </summary>
Public Module enums
    Public Enum informacion_dibujarCurva
        NO_OK
        OK
        RESTART
    End Enum

    Public Enum modosHorizontal As Byte
        AUTOSIZE
        FIXED_MOVING
        FIXED_RESTART
        FIXED
    End Enum
    Public Enum modosVertical As Byte
        AUTOSIZE
        FIXED
        FIXED_CENTERED
    End Enum


End Module
