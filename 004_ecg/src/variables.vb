' Holds the single program-wide strChInfo record of per-lead information.
Imports circularBuffer
Public Module variables


    Public _ChInfo As typedefs.strChInfo
End Module
