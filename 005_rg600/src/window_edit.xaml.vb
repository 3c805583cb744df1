Imports System.Windows

Public Class EditStudyWindow
    ''' <summary>
    ''' The title is set once here and does not follow later changes to the string.
    ''' </summary>
    Public Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        Me.Title = loc.GetString("menu_editar_estudio")
        label_id.Content = loc.GetString("patient_id")
        label_nombre_paciente.Content = loc.GetString("nombre_paciente")
        label_diagnostico_profesional.Content = loc.GetString("diagnosis_profesional")
        ok_button.Content = loc.GetString("ok")
        Me.DataContext = ViewModel
    End Sub

    Private Sub ok_button_Click(sender As Object, e As RoutedEventArgs) Handles ok_button.Click
        Me.Close()
    End Sub
End Class
