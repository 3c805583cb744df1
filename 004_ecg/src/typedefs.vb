Imports circularBuffer
Public Module typedefs
    ''' <summary>
    ''' min and max hold the peak values of a lead.
    ''' </summary>
    Public Structure strMinMax
        Dim min As Single
        Dim max As Single
        Dim med As Single 'Valor medio (frecuentemente el nivel de offset automatico)
    End Structure

    Public Structure strInfo
        ' Descriptor de los canales de las derivaciones de electrodos
        Dim peekValues As strMinMax
        Dim autoOffset As Single
    End Structure


    Public Structure strFlagsPoint
        Dim flagState As Byte
        Dim flagDescriptor As String
    End Structure

    ''' <summary>
    ''' Both buffers are Nothing until assigned.
    ''' </summary>
    Public Structure strFlagsLists
        Dim flagState As circularBuffer(Of Byte)
        Dim flagDescriptor As circularBuffer(Of String)
    End Structure



    ''' <summary>
    ''' One strInfo per lead, with field names matching the lead names. As a structure it is copied
    ''' on assignment.
    ''' </summary>
    Public Structure strChInfo
        Dim I As strInfo
        ' Descriptor de los canales de las derivaciones de electrodos
        Dim II As strInfo
        Dim III As strInfo
        Dim aVR As strInfo
        Dim aVL As strInfo
        Dim aVF As strInfo
        Dim V1 As strInfo
        Dim V2 As strInfo
        Dim V3 As strInfo
        Dim V4 As strInfo
        Dim V5 As strInfo
        Dim V6 As strInfo
    End Structure
End Module
