''' <summary>
''' Base for filters that write into salida. Derivar, DerivarCuadradoConSigno and EncontrarFlancos
''' share one pattern. When punto &lt; 0, salida is rebuilt from all of entrada. Otherwise one
''' result for sample punto is appended.
''' </summary>
Public MustInherit Class filter
#Region "variables"
    Private _name As String = ""
    ''' <summary>
    ''' m_derivadaDeltaPuntos is the lag of each difference, and m_derivadaDeltaPuntos2 is the last
    ''' extra lag summed in _encontrarFlancos. The setters ignore 0, so both stay at least 1.
    ''' </summary>
    Private m_derivadaDeltaPuntos As UShort = 2
    Private m_derivadaDeltaPuntos2 As UShort = 4
#End Region
#Region "propiedades"
    Public Property name As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
        End Set
    End Property
    Public Property derivadaDeltaPuntos As UShort
        Get
            Return m_derivadaDeltaPuntos
        End Get
        Set(value As UShort)
            If value > 0 Then m_derivadaDeltaPuntos = value
        End Set
    End Property
    Public Property derivadaDeltaPuntos2 As UShort
        Get
            Return m_derivadaDeltaPuntos2
        End Get
        Set(value As UShort)
            If value > 0 Then m_derivadaDeltaPuntos2 = value
        End Set
    End Property
#End Region
#Region "métodos privados"

    ''' <summary>
    ''' Adds the difference at punto to the lag-m_derivadaDeltaPuntos differences taken at offsets
    ''' m_derivadaDeltaPuntos through m_derivadaDeltaPuntos2, then squares the total while keeping
    ''' its sign. With lags 2 and 4 on a ramp x[n] = n, four differences of 2 sum to 8, giving a
    ''' result of 64.
    ''' </summary>
    Private Function _encontrarFlancos(ByRef entrada As circularBuffer(Of Single), ByVal punto As Integer) As Single
        Dim resultado_flanco As Single
        Dim diferencia_menor_derivadaDeltaPuntos As Single

        resultado_flanco = 0

        ' The oldest sample read is punto - m_derivadaDeltaPuntos2 - m_derivadaDeltaPuntos, so
        ' earlier points yield 0. With the defaults, punto must be at least 6.
        If punto - m_derivadaDeltaPuntos2 >= m_derivadaDeltaPuntos Then

            diferencia_menor_derivadaDeltaPuntos = entrada(punto - 0) - entrada(punto - m_derivadaDeltaPuntos)

            For i = m_derivadaDeltaPuntos To m_derivadaDeltaPuntos2
                diferencia_menor_derivadaDeltaPuntos += entrada(punto - i) - entrada(punto - i - m_derivadaDeltaPuntos)
            Next

            resultado_flanco = diferencia_menor_derivadaDeltaPuntos
        End If

        Dim Bnegado As Boolean

        ' Squaring loses the sign, so it is recorded first and reapplied afterwards: -3 becomes
        ' -9.
        If resultado_flanco < 0 Then
            Bnegado = True
        Else
            Bnegado = False
        End If

        resultado_flanco = resultado_flanco ^ 2

        If Bnegado Then
            resultado_flanco *= -1
        End If

        Return resultado_flanco

    End Function

#End Region
#Region "derivadas, encontrar flancos"

    ''' <summary>
    ''' Takes the difference between a sample and the one m_derivadaDeltaPuntos earlier; samples
    ''' with no such predecessor give 0. With lag 2, the input 1, 4, 9 rebuilds to 0, 0, 8. Returns
    ''' the last value computed, or 0 for an empty input.
    ''' </summary>
    Public Function Derivar(ByRef entrada As circularBuffer(Of Int16), Optional ByVal punto As Integer = -1) As Single

        Dim resultado As Single

        If punto < 0 Then

            ' salida is the buffer supplied by the derived class, so the rebuild discards whatever
            ' earlier calls appended there.
            salida.clear()
            For i As Integer = 0 To entrada.count - 1

                resultado = 0
                If i >= m_derivadaDeltaPuntos Then
                    resultado = CSng(entrada(i - 0)) - CSng(entrada(i - m_derivadaDeltaPuntos))
                End If
                salida.add(resultado)

            Next

        Else

            resultado = 0
            If punto >= m_derivadaDeltaPuntos Then
                resultado = CSng(entrada(punto - 0)) - CSng(entrada(punto - m_derivadaDeltaPuntos))
            End If
            salida.add(resultado)

        End If

        Return resultado

    End Function
    ''' <summary>
    ''' Uses the same difference as Derivar, squared with its sign kept. The 8 from the Derivar
    ''' example becomes 64, and a difference of -8 becomes -64.
    ''' </summary>
    Public Function DerivarCuadradoConSigno(ByRef entrada As circularBuffer(Of Int16), Optional ByVal punto As Integer = -1) As Single

        Dim resultado As Single
        Dim signo As Boolean

        If punto < 0 Then

            salida.clear()
            For i As Integer = 0 To entrada.count - 1

                resultado = 0
                If i >= m_derivadaDeltaPuntos Then
                    resultado = CSng(entrada(i - 0)) - CSng(entrada(i - m_derivadaDeltaPuntos))
                End If
                If resultado < 0 Then
                    signo = True
                Else
                    signo = False
                End If
                resultado = resultado ^ 2
                If signo Then
                    resultado *= -1
                End If
                salida.add(resultado)

            Next

        Else

            resultado = 0
            If punto >= m_derivadaDeltaPuntos Then
                resultado = CSng(entrada(punto - 0)) - CSng(entrada(punto - m_derivadaDeltaPuntos))
            End If

            If resultado < 0 Then
                signo = True
            Else
                signo = False
            End If
            resultado = resultado ^ 2
            If signo Then
                resultado *= -1
            End If


            salida.add(resultado)

        End If

        Return resultado

    End Function

    ''' <summary>
    ''' Applies _encontrarFlancos to every sample, or only to punto, appending each result to salida
    ''' and returning the last. An empty input in rebuild mode returns 0.
    ''' </summary>
    Public Function EncontrarFlancos(ByRef entrada As circularBuffer(Of Single), Optional ByVal punto As Integer = -1) As Single
        Dim resultado_flanco As Single

        If punto < 0 Then
            salida.clear()
            For i As Integer = 0 To entrada.count - 1
                resultado_flanco = _encontrarFlancos(entrada, i)

                salida.add(resultado_flanco)
            Next
        Else
            resultado_flanco = _encontrarFlancos(entrada, punto)

            salida.add(resultado_flanco)
        End If

        Return resultado_flanco

    End Function
#End Region


    Public MustOverride Sub clear()
    Public MustOverride Function clone() As filter

    ''' <summary>
    ''' Each concrete filter owns the output buffer that the shared methods above clear and append
    ''' to.
    ''' </summary>
    Public MustOverride ReadOnly Property salida As circularBuffer(Of Double)

    ''' <summary>
    ''' Concrete filters supply one execute per input sample type, with punto defaulting to -1.
    ''' </summary>
    Public MustOverride Function execute(ByRef entrada As circularBuffer(Of UInt16), Optional punto As Integer = -1) As Double
    Public MustOverride Function execute(ByRef entrada As circularBuffer(Of Int16), Optional punto As Integer = -1) As Double
    Public MustOverride Function execute(ByRef entrada As circularBuffer(Of Single), Optional punto As Integer = -1) As Double
    Public MustOverride Function execute(ByRef entrada As circularBuffer(Of Double), Optional punto As Integer = -1) As Double

End Class
