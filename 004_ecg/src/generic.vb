' Stores multi-lead ECG samples as one circular buffer per lead, keyed by the twelve standard
' leads, and moves whole samples in and out as strECGPoint objects. strECGPoint carries one value
' per lead under the same twelve keys, so Add and the indexer can pair keys between the two. Add
' appends each lead's value to that lead's buffer, and the indexer reads or writes position i in
' every buffer at once. filtroCanales_str uses the same per-lead key layout for filter objects.
Imports System.Linq
Imports circularBuffer

Public Class ecg_data(Of T)
    Public Class channel
        Public derivation As ecg_derivation.ecg_derivations
        Public data As circularBuffer(Of T)
    End Class

    ''' <summary>
    ''' my_new fills all twelve keys, and the lookups below assume they are still present.
    ''' </summary>
    Public channels As New Dictionary(Of ecg_derivation.ecg_derivations, channel)

    ''' <summary>
    ''' The parameterless form builds buffers of size 0, and my_new clears the table again.
    ''' </summary>
    Sub New()
        Me.channels.Clear()
        my_new(0)
    End Sub

    Sub New(ByVal tamaño As Integer)
        my_new(tamaño)
    End Sub

    ''' <summary>
    ''' Clears the table first, so a second call does not hit Add's duplicate-key exception. Each
    ''' lead then gets its own buffer created with tamaño.
    ''' </summary>
    Private Sub my_new(ByVal tamaño As Integer)

        Me.channels.Clear()
        Me.channels.Add(ecg_derivation.ecg_derivations.I, New channel With {.derivation = ecg_derivation.ecg_derivations.I})
        Me.channels.Add(ecg_derivation.ecg_derivations.II, New channel With {.derivation = ecg_derivation.ecg_derivations.II})
        Me.channels.Add(ecg_derivation.ecg_derivations.III, New channel With {.derivation = ecg_derivation.ecg_derivations.III})
        Me.channels.Add(ecg_derivation.ecg_derivations.aVR, New channel With {.derivation = ecg_derivation.ecg_derivations.aVR})
        Me.channels.Add(ecg_derivation.ecg_derivations.aVL, New channel With {.derivation = ecg_derivation.ecg_derivations.aVL})
        Me.channels.Add(ecg_derivation.ecg_derivations.aVF, New channel With {.derivation = ecg_derivation.ecg_derivations.aVF})
        Me.channels.Add(ecg_derivation.ecg_derivations.V1, New channel With {.derivation = ecg_derivation.ecg_derivations.V1})
        Me.channels.Add(ecg_derivation.ecg_derivations.V2, New channel With {.derivation = ecg_derivation.ecg_derivations.V2})
        Me.channels.Add(ecg_derivation.ecg_derivations.V3, New channel With {.derivation = ecg_derivation.ecg_derivations.V3})
        Me.channels.Add(ecg_derivation.ecg_derivations.V4, New channel With {.derivation = ecg_derivation.ecg_derivations.V4})
        Me.channels.Add(ecg_derivation.ecg_derivations.V5, New channel With {.derivation = ecg_derivation.ecg_derivations.V5})
        Me.channels.Add(ecg_derivation.ecg_derivations.V6, New channel With {.derivation = ecg_derivation.ecg_derivations.V6})

        For Each ch In Me.channels
            ch.Value.data = New circularBuffer(Of T)(tamaño)
        Next

    End Sub

    Public Sub Clear()
        For Each channel In Me.channels
            channel.Value.data.clear()
        Next
    End Sub

    ''' <summary>
    ''' Only keys present in the point are written. A key not found in channels makes the dictionary
    ''' indexer raise KeyNotFoundException.
    ''' </summary>
    Public Sub Add(ByVal p As strECGPoint(Of T))
        For Each e As ecg_derivation.ecg_derivations In p.channels.Keys.ToArray()
            Me.channels(e).data.add(p.channels(e))
        Next
    End Sub

    ''' <summary>
    ''' The getter assembles a new point from position i of all twelve buffers. The setter writes
    ''' each key of the given point at position i and leaves leads absent from it untouched.
    ''' </summary>
    Default Public Property Item(i As Integer) As strECGPoint(Of T)
        Get
            Dim p As New strECGPoint(Of T)
            For Each e As ecg_derivation.ecg_derivations In Me.channels.Keys.ToArray()
                p.channels(e) = Me.channels(e).data.item(i)
            Next
            Return p
        End Get

        Set(value As strECGPoint(Of T))

            For Each e As ecg_derivation.ecg_derivations In value.channels.Keys.ToArray()
                Me.channels(e).data.item(i) = value.channels(e)
            Next
        End Set

    End Property

    ''' <summary>
    ''' A lead missing from channels makes the dictionary indexer throw KeyNotFoundException, which
    ''' is swallowed. Callers get Nothing both for an unknown lead and for a channel stored as
    ''' Nothing.
    ''' </summary>
    Public Function getData(ByVal canal As ecg_derivation.ecg_derivations) As circularBuffer(Of T)
        Try
            Dim n As channel = Me.channels(canal)
            If n IsNot Nothing Then
                Return n.data
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function
End Class


Public Class strECGPoint(Of T)
    Public channels As New Dictionary(Of ecg_derivation.ecg_derivations, T)
    ''' <summary>
    ''' Every lead starts at Nothing, which for a value type T is its default, for example 0 for
    ''' Single. A fresh point therefore holds zeros rather than missing entries.
    ''' </summary>
    Sub New()
        With Me.channels
            .Clear()
            .Add(ecg_derivation.ecg_derivations.I, Nothing)
            .Add(ecg_derivation.ecg_derivations.II, Nothing)
            .Add(ecg_derivation.ecg_derivations.III, Nothing)
            .Add(ecg_derivation.ecg_derivations.aVR, Nothing)
            .Add(ecg_derivation.ecg_derivations.aVL, Nothing)
            .Add(ecg_derivation.ecg_derivations.aVF, Nothing)
            .Add(ecg_derivation.ecg_derivations.V1, Nothing)
            .Add(ecg_derivation.ecg_derivations.V2, Nothing)
            .Add(ecg_derivation.ecg_derivations.V3, Nothing)
            .Add(ecg_derivation.ecg_derivations.V4, Nothing)
            .Add(ecg_derivation.ecg_derivations.V5, Nothing)
            .Add(ecg_derivation.ecg_derivations.V6, Nothing)
        End With
    End Sub
End Class

Public Class filtroCanales_str
    Public filters As New Dictionary(Of ecg_derivation.ecg_derivations, filter)

    ''' <summary>
    ''' Each lead key exists from the start, with Nothing as its filter.
    ''' </summary>
    Sub New()
        With Me.filters
            .Clear()
            .Add(ecg_derivation.ecg_derivations.I, Nothing)
            .Add(ecg_derivation.ecg_derivations.II, Nothing)
            .Add(ecg_derivation.ecg_derivations.III, Nothing)
            .Add(ecg_derivation.ecg_derivations.aVR, Nothing)
            .Add(ecg_derivation.ecg_derivations.aVL, Nothing)
            .Add(ecg_derivation.ecg_derivations.aVF, Nothing)
            .Add(ecg_derivation.ecg_derivations.V1, Nothing)
            .Add(ecg_derivation.ecg_derivations.V2, Nothing)
            .Add(ecg_derivation.ecg_derivations.V3, Nothing)
            .Add(ecg_derivation.ecg_derivations.V4, Nothing)
            .Add(ecg_derivation.ecg_derivations.V5, Nothing)
            .Add(ecg_derivation.ecg_derivations.V6, Nothing)
        End With
    End Sub
End Class
