Public Class SplashWindow
    ''' <summary>
    ''' Version.ToString(3) shows major.minor.build and leaves out the revision.
    ''' </summary>
    Public Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        Me.Title = My.Application.Info.ProductName & " - v." + My.Application.Info.Version.ToString(3)

        Me.text_info.Text = My.Application.Info.ProductName & " - v." + My.Application.Info.Version.ToString(3)

    End Sub
End Class
