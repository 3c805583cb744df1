' Holds the application-wide error handler, configuration, localizer and main-window reference,
' runs startup for the main window, and supplies WPF converters for bindings. init must run before
' any command uses window_main_instance or settings loaded from file.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Threading
Public Module module_main

Public errorHandler As New errorHandler
Public appCfg As New applicationConfig

Public loc As New Localizer("rg600.strings", System.Reflection.Assembly.GetExecutingAssembly)

Public window_main_instance As MainWindow = Nothing

''' <summary>
''' Order matters: defaults are set first so the file read can override them, the error log folder
''' is derived from the resulting logPath, and DataContext is assigned last, after printer and view
''' model setup.
''' </summary>
Public Sub init(ByRef mf As MainWindow)

    window_main_instance = mf

    '' Default Application Cfg
    appCfg.toDefault()

    '' Try Loading User Cfg
    Dim cfg_loaded As Boolean = appCfg.readFromFile(System.IO.Path.Combine(appCfg.cfgPath, "app.xcfg"))

    AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf MyApplication_UnhandledException

    errorHandler.logPath = appCfg.logPath
    ' Errors go to an error subfolder under the configured log path, created when absent.
    errorHandler.logPath = IO.Path.Combine(errorHandler.logPath, "error\")
    If Not IO.Directory.Exists(errorHandler.logPath) Then IO.Directory.CreateDirectory(errorHandler.logPath)

    '' Init MVC Model
    printer_init()
    Vm_init()

    mf.DataContext = ViewModel

End Sub

Public Sub doEvents()

    ' Invoking an empty callback at Background priority blocks until the dispatcher has handled
    ' queued higher-priority work such as input and rendering.
    Windows.Application.Current.Dispatcher.Invoke(DispatcherPriority.Background, New Action(Function() 7))

End Sub

Private Sub MyApplication_UnhandledException(sender As Object, e As UnhandledExceptionEventArgs)

    ' Writes the exception to the error log first, then shows its full text in a message box.
    errorHandler.writeLog(CType(e.ExceptionObject, Exception), System.Diagnostics.TraceEventType.Error, "Unhandled Exception")
    Dim dr As MsgBoxResult = MsgBox(CType(e.ExceptionObject, Exception).ToString())

End Sub

Public Sub Raise_Exception(ex As Exception)

    errorHandler.writeLog(ex, System.Diagnostics.TraceEventType.Error, "Raised Exception")
    Dim dr As MsgBoxResult = MsgBox(ex.ToString())

End Sub

Public Sub estudios_clear()
    ViewModel.estudios_clear()
End Sub


End Module

#Region "Converters"
Public Class MultiValueConverter
    Implements System.Windows.Data.IMultiValueConverter

    Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IMultiValueConverter.Convert
        ' Returns a copy of the bound values array, so a command parameter gets a snapshot of all
        ' values at conversion time.
        Return values.Clone()
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As _
       System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Return value.Clone()
    End Function
End Class

Public Class MarginConverter_bottom
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, _
                            ByVal targetType As Type, _
                            ByVal parameter As Object, _
                            ByVal culture As Globalization.CultureInfo _
                            ) As Object _
                            Implements IValueConverter.Convert

        ' Uses the bound value as the bottom margin only; for example 12 gives Thickness(0, 0, 0,
        ' 12).
        Return New Thickness(0, 0, 0, value)
    End Function

    Public Function ConvertBack(ByVal value As Object, _
                                ByVal targetType As Type, _
                                ByVal parameter As Object, _
                                ByVal culture As Globalization.CultureInfo _
                                ) As Object _
                                Implements IValueConverter.ConvertBack

        ' Conversion is one-way; ConvertBack returns Nothing.
        Return Nothing
    End Function
End Class
#End Region
