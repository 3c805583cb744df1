' Implements two WPF commands that run a supplied action when invoked and answer whether they may
' run now. RelayCommand takes an optional predicate and lets callers force a re-query through its
' own event as well as the global CommandManager.RequerySuggested. command_handler takes an
' optional Func instead. It can watch an object's PropertyChanged and ask the CommandManager to
' re-query when one named property changes. Both return True from CanExecute when no predicate was
' given.
Imports System.Windows.Input

Public Class RelayCommand
    Implements ICommand

    ''' <summary>
    ''' With this overload _canExecute stays Nothing, so CanExecute always returns True and
    ''' RaiseCanExecuteChanged does nothing.
    ''' </summary>
    Public Sub New(ByVal execute As Action(Of Object))
        _execute = execute
    End Sub

    Public Sub New(ByVal execute As Action(Of Object), ByVal canExecute As System.Predicate(Of Object))
        If (execute Is Nothing) Then Throw New ArgumentNullException("execute")
        _execute = execute
        _canExecute = canExecute
    End Sub

    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
        ' No predicate means the command is always enabled.
        Return If(_canExecute Is Nothing, True, _canExecute(parameter))
    End Function


    ''' <summary>
    ''' Private backing event that lets RaiseCanExecuteChanged reach subscribers without waiting for
    ''' CommandManager.
    ''' </summary>
    Private Event _internalCanExecuteChanged As System.EventHandler
    Public Custom Event CanExecuteChanged As System.EventHandler Implements System.Windows.Input.ICommand.CanExecuteChanged
        AddHandler(ByVal value As System.EventHandler)
            AddHandler Me._internalCanExecuteChanged, value
            ' Each subscriber is attached to both sources, so it hears both the explicit raise and
            ' the CommandManager's own re-query.
            AddHandler System.Windows.Input.CommandManager.RequerySuggested, value
        End AddHandler
        RemoveHandler(ByVal value As System.EventHandler)
            RemoveHandler Me._internalCanExecuteChanged, value
            ' Detaches from both sources, mirroring AddHandler.
            RemoveHandler System.Windows.Input.CommandManager.RequerySuggested, value
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As System.EventArgs)
        End RaiseEvent
    End Event

    Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
        _execute(parameter)
    End Sub

    Public Sub RaiseCanExecuteChanged()
        ' Raises only when a predicate exists, because without one the answer cannot change.
        If _canExecute IsNot Nothing Then OnCanExecuteChanged()
    End Sub

    Protected Overridable Sub OnCanExecuteChanged()
        ' Passes Nothing as the EventArgs.
        RaiseEvent _internalCanExecuteChanged(Me, Nothing)
    End Sub

    Private _execute As Action(Of Object)
    Private _canExecute As System.Predicate(Of Object)
End Class

Public Class command_handler
    Implements ICommand

    Public Sub New(ByVal execAction As Action(Of Object))
        Me.execAction = execAction
    End Sub

    Private execAction As Action(Of Object)
    Private canExecFunc As System.Func(Of Object, Boolean)
    Private vm As vm_class = Nothing
    Private onChangedPropertyName As String = ""
    ''' <summary>
    ''' The vm argument may be Nothing, in which case the command never listens for property
    ''' changes.
    ''' </summary>
    Sub New(ByVal execAction As Action(Of Object), ByVal canExecFunc As System.Func(Of Object, Boolean), vm As vm_class, ByVal onChangedPropertyName As String)
        Me.execAction = execAction
        Me.canExecFunc = canExecFunc
        Me.vm = vm
        Me.onChangedPropertyName = onChangedPropertyName
        ' The subscription lives as long as vm does, and nothing in this class removes it.
        If vm IsNot Nothing Then AddHandler vm.PropertyChanged, AddressOf OnPropertyChanged
    End Sub
    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        If canExecFunc IsNot Nothing Then
            Return canExecFunc(parameter)
        Else
            Return True
        End If
    End Function

    Public Custom Event CanExecuteChanged As System.EventHandler Implements System.Windows.Input.ICommand.CanExecuteChanged
        AddHandler(ByVal value As System.EventHandler)
            ' Subscribers are held only by CommandManager.RequerySuggested, so the re-query is
            ' driven solely by CommandManager.
            AddHandler System.Windows.Input.CommandManager.RequerySuggested, value
        End AddHandler
        RemoveHandler(ByVal value As System.EventHandler)
            RemoveHandler System.Windows.Input.CommandManager.RequerySuggested, value
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As System.EventArgs)
            System.Windows.Input.CommandManager.InvalidateRequerySuggested()
        End RaiseEvent
    End Event

    Public Sub OnPropertyChanged(sender As Object, args As Global.System.ComponentModel.PropertyChangedEventArgs)
        ' An empty or blank name disables the watch.
        If String.IsNullOrWhiteSpace(onChangedPropertyName) = False Then
            ' The comparison is ordinal and case-sensitive. With the name "Puerto", a change to
            ' "puerto" or to any other property does not trigger a re-query.
            If String.Equals(onChangedPropertyName, args.PropertyName) Then
                System.Windows.Input.CommandManager.InvalidateRequerySuggested()
            End If
        End If
    End Sub
    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        ' A Nothing action makes Execute a no-op.
        If execAction IsNot Nothing Then execAction(parameter)
    End Sub
End Class
