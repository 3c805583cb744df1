' Keeps one shared list of log lines, changed only through the UI dispatcher so bound WPF views
' see each change on their own thread.
Imports System.Collections.ObjectModel
Imports System.Windows.Threading
Module module_log

Public log_list As New ObservableCollection(Of String)

Public Sub log_clear()

    Windows.Application.Current.Dispatcher.Invoke(Sub() log_list.Clear())

End Sub

Public Sub log_add(ByVal s As String)

    Dim log_string As String = ""
    ' Each line starts with local time to the millisecond, then " - ".
    log_string = String.Format("{0}{1:yyyy-MM-dd HH:mm:ss.fff} - ", log_string, Now())
    log_string = String.Format("{0}{1}", log_string, s)

    Windows.Application.Current.Dispatcher.Invoke(Sub() log_list.Add(log_string))

End Sub

End Module
