' Code-behind for the main window. The constructor localizes menu and button text, sets the title
' and binds the log list. On closing, the window writes the app configuration to app.xcfg. Other
' handlers clear the log or the study list and keep the left grid column from crowding out the
' right one.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input

Class MainWindow
    ''' <summary>
    ''' Set once on the first ContentRendered.
    ''' </summary>
    Private _shown As Boolean = False
    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Runs on every close attempt, and the close is never cancelled here.
        appCfg.saveToFile(IO.Path.Combine(appCfg.cfgPath, "app.xcfg"))
    End Sub

    Private Sub MainWindow_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' No keys are handled yet.
        Select Case e.Key

        End Select
    End Sub

    Private Sub window_main_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        Try
            ' Caps column 0 so column 2 keeps its minimum. For example, an ActualWidth of 800 and
            ' a MinWidth of 200 give a MaxWidth of 600. Any exception is ignored.
            main_grid.ColumnDefinitions(0).MaxWidth = main_grid.ActualWidth - main_grid.ColumnDefinitions(2).MinWidth
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Log_clear_button_Click(sender As Object, e As RoutedEventArgs) Handles log_clear_button.Click
        log_clear()
    End Sub

    Private Sub window_main_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered
        If (_shown = False) Then
            _shown = True
        End If
    End Sub

    Private Sub Estudios_clear_button_Click(sender As Object, e As RoutedEventArgs) Handles estudios_clear_button.Click
        estudios_clear()
    End Sub

    Public Sub New()

        ' Esta llamada es exigida por el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        init(Me)
        ' Captions are set after InitializeComponent, because the named elements exist only after
        ' it has run.
        menu_archivo.Header = loc.GetString("menu_file")
        menu_exportar_log.Header = loc.GetString("menu_exportar_log")
        menu_importar_log.Header = loc.GetString("menu_importar_log")
        menu_abrir_log.Header = loc.GetString("menu_abrir_carpeta_log")
        menu_quit.Header = loc.GetString("menu_quit")
        menu_comunicaciones.Header = loc.GetString("menu_comm")
        menu_puertos_refrescar.Header = loc.GetString("menu_ports_refresh")
        menu_puertos_nohay.Header = loc.GetString("menu_ports_no_ports")
        menu_puerto_conectar.Header = loc.GetString("menu_port_open")
        menu_puerto_desconectar.Header = loc.GetString("menu_port_close")
        menu_editar.Header = loc.GetString("menu_edit")
        menu_editar_estudio.Header = loc.GetString("menu_editar_estudio")
        menu_imprimir.Header = loc.GetString("menu_imprimir")
        log_clear_button.Content = loc.GetString("limpiar_log")
        estudios_clear_button.Content = loc.GetString("limpiar_estudios")
        Me.Title = My.Application.Info.ProductName & " - v." & My.Application.Info.Version.ToString(3)
        ' The ListBox shows whatever log_list holds.
        log_listbox.ItemsSource = log_list
    End Sub
End Class
