''' <summary>
''' Ring buffer of Single samples that also tracks the running minimum and maximum of added values.
''' reset_MaxMin saves the current extremes as the previous pair and reloads sentinels, so the next
''' add replaces both.
''' </summary>
Public Class circularBuffer_single
    Inherits circularBuffer(Of Single)

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal tamaño As UInt32)
        MyBase.New(tamaño)
    End Sub

    Public Overrides Sub addItem_MaxMin(ByVal valor As Single)
        add(valor)
        If valor > _max Then _max = valor
        If valor < _min Then _min = valor
    End Sub


    Public Overrides Sub reset_MaxMin(Optional resetPreviousAlso As Boolean = False)
        _minPrev = _min
        _maxPrev = _max
        _max = Single.MinValue
        _min = Single.MaxValue
        If resetPreviousAlso Then
            _maxPrev = _max
            _minPrev = _min
        End If
    End Sub

End Class
