' Acts as the main window's WPF view model, exposing serial-port selection and control, log import
' and export, status text, and a list of study records with one selected for editing and printing.
' Properties raise PropertyChanged by name so bindings re-read them, and each command object is
' created lazily on first access and then reused. The port list is filled as a side effect of
' reading serial_ports, so the other port properties depend on that getter having run. The
' selected record, estudio_impresion, must be set before the study commands and the estudio_
' wrapper properties can work.
Imports comunicaciones
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Input
Public Class vm_class
	Implements INotifyPropertyChanged

	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
	''' <summary>
	''' The name passed must match the public property exactly, or bindings to it will not refresh.
	''' </summary>
	Private Sub NotifyPropertyChanged(ByVal info As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
	End Sub
#Region "Ports_View"
	''' <summary>
	''' Cache of port names, refilled only by the serial_ports getter; the availability, visibility
	''' and selection properties and the open check all read this cache.
	''' </summary>
	Dim serial_ports_list As New List(Of String)
	Public ReadOnly Property serial_ports_available As Boolean
		Get
			If serial_ports_list.Count > 0 Then
				Return True
			Else
				Return False
			End If
		End Get
	End Property
	Public ReadOnly Property serial_ports_available_visibility As Visibility
		Get
			If serial_ports_list.Count > 0 Then
				Return Visibility.Visible
			Else
				Return Visibility.Collapsed
			End If
		End Get
	End Property
	Public ReadOnly Property not_serial_ports_available_visibility As Visibility
		Get
			If serial_ports_list.Count > 0 Then
				Return Visibility.Collapsed
			Else
				Return Visibility.Visible
			End If
		End Get
	End Property
	''' <summary>
	''' Reading this re-enumerates the ports, replaces the cache and notifies both visibility
	''' properties, so each binding refresh is also a port rescan.
	''' </summary>
	Public ReadOnly Property serial_ports As String()
		Get
			serial_ports_list.Clear()
			serial_ports_list.AddRange(serialPort.getSerialPorts_names())
			NotifyPropertyChanged("serial_ports_available_visibility")
			NotifyPropertyChanged("not_serial_ports_available_visibility")
			Return serial_ports_list.ToArray
		End Get
	End Property
	''' <summary>
	''' Prefers the configured port while it is still listed, otherwise falls back to the first
	''' listed port and stores it in appCfg, and returns Nothing when the list is empty. Example:
	''' configured COM3 with ports COM1 and COM4 yields COM1 and rewrites the setting.
	''' </summary>
	Public Property serial_port As String
		Get
			If serial_ports_list.Contains(appCfg.serial_port) Then
				Return appCfg.serial_port
			ElseIf serial_ports_list.Count > 0 Then
				appCfg.serial_port = serial_ports_list(0)
				Return appCfg.serial_port
			Else
				Return Nothing
			End If
		End Get
		Set(value As String)
			appCfg.serial_port = value
		End Set
	End Property
	Public ReadOnly Property serial_port_state As String
		Get
			' Shows "-" until a port object has been created, then that object's own state text.
			If i_port Is Nothing Then
				Return "-"
			Else
				Return i_port.state_string
			End If
		End Get
	End Property
	Dim _cmd_ports_refresh As RelayCommand = Nothing
	Public ReadOnly Property cmd_ports_refresh As RelayCommand
		Get
			' Built once on first read; later reads return the same command object to the
			' bindings.
			If _cmd_ports_refresh Is Nothing Then
				_cmd_ports_refresh = New RelayCommand(AddressOf cmd_ports_refresh_exec, AddressOf cmd_ports_refresh_can_exec)
			End If
			Return _cmd_ports_refresh
		End Get
	End Property

	''' <summary>
	''' Only raises a change for serial_ports; the bound view then re-reads that getter, which
	''' performs the actual rescan.
	''' </summary>
	Public Sub cmd_ports_refresh_exec()
		NotifyPropertyChanged("serial_ports")
	End Sub

	Public Function cmd_ports_refresh_can_exec(ByVal e) As Boolean
		Return True
	End Function
	Dim _cmd_port_open As RelayCommand = Nothing
	Public ReadOnly Property cmd_port_open As RelayCommand
		Get
			If _cmd_port_open Is Nothing Then
				_cmd_port_open = New RelayCommand(AddressOf cmd_port_open_exec, AddressOf cmd_port_open_can_exec)
			End If
			Return _cmd_port_open
		End Get
	End Property

	''' <summary>
	''' Replaces any earlier port object with a new one for the configured name, clearing
	''' received_data and setting receiving_ecg_data to 0 before opening, so bytes from an earlier
	''' session are not kept.
	''' </summary>
	Public Sub cmd_port_open_exec()
		If Not i_port Is Nothing Then i_port.close()
		i_port = New serialPort(appCfg.serial_port)
		received_data.Clear()
		receiving_ecg_data = 0
		i_port.open()
		' Asks WPF to re-query CanExecute so the open and close buttons reflect the new port state
		' at once.
		CommandManager.InvalidateRequerySuggested()
		NotifyPropertyChanged("serial_port_state")
	End Sub

	''' <summary>
	''' Enabled only when at least one port is listed and the current port object, if any, is not in
	''' the opened state.
	''' </summary>
	Public Function cmd_port_open_can_exec(ByVal e) As Boolean
		If Not serial_ports_list.Count > 0 Then Return False
		If i_port Is Nothing Then Return True
		If i_port.state = portState.PORT_STATES._OPENED Then Return False
		Return True
	End Function
	Dim _cmd_port_close As RelayCommand = Nothing
	Public ReadOnly Property cmd_port_close As RelayCommand
		Get
			If _cmd_port_close Is Nothing Then
				_cmd_port_close = New RelayCommand(AddressOf cmd_port_close_exec, AddressOf cmd_port_close_can_exec)
			End If
			Return _cmd_port_close
		End Get
	End Property

	Public Sub cmd_port_close_exec()
		If Not i_port Is Nothing Then i_port.close()
		CommandManager.InvalidateRequerySuggested()
		NotifyPropertyChanged("serial_port_state")
	End Sub

	Public Function cmd_port_close_can_exec(ByVal e) As Boolean
		' Enabled once a port object exists and it is neither closing nor closed.
		If i_port Is Nothing Then Return False
		If i_port.state = portState.PORT_STATES._CLOSING Or i_port.state = portState.PORT_STATES._CLOSED Then Return False
		Return True
	End Function


	'' Ports View
	Dim _cmd_quit As ICommand = Nothing
	Public ReadOnly Property cmd_quit As ICommand
		Get
			If _cmd_quit Is Nothing Then
				_cmd_quit = New command_handler(AddressOf cmd_quit_exec, AddressOf cmd_quit_can_exec, Nothing, Nothing)
			End If
			Return _cmd_quit
		End Get
	End Property

	Public Sub cmd_quit_exec()
		' Relies on init having stored the main window in window_main_instance.
		window_main_instance.Close()
	End Sub

	Public Function cmd_quit_can_exec(ByVal e) As Boolean
		Return True
	End Function

	Dim _cmd_import_log As ICommand = Nothing
	Public ReadOnly Property cmd_import_log As ICommand
		Get
			If _cmd_import_log Is Nothing Then
				_cmd_import_log = New command_handler(AddressOf cmd_import_log_exec, AddressOf cmd_import_log_can_exec, Nothing, Nothing)
			End If
			Return _cmd_import_log
		End Get
	End Property

	''' <summary>
	''' Reads a UTF-8 text file line by line, each line holding hex byte values separated by dashes,
	''' and passes each line's bytes to processNewData with False as its third argument. Example:
	''' the line "0A-FF-03" becomes bytes 10, 255 and 3 with a count of 3.
	''' </summary>
	Public Sub cmd_import_log_exec()

		Dim dialog As New Microsoft.Win32.OpenFileDialog
		' Set file dialog settings
		dialog.DefaultExt = "txt"
		dialog.Filter = String.Format(loc.GetString("txt_files_filter"))
		' Show file dialog
		If dialog.ShowDialog Then
			' Open file
			If IO.File.Exists(dialog.FileName) Then

				Dim ficheiro As New StreamReader(dialog.FileName, System.Text.Encoding.UTF8)

				Do While Not ficheiro.EndOfStream

					Dim s = ficheiro.ReadLine

					Dim data As New List(Of Byte)

					For Each c As String In s.Split("-")
						' Val with the &H prefix parses the piece as hexadecimal; its Double
						' result is narrowed to Byte when added.
						data.Add(Val(String.Format("&H{0}", c)))
					Next

					processNewData(data.ToArray, data.Count, False)

				Loop
				ficheiro.Close()

			End If
		End If
		dialog = Nothing

	End Sub

	Public Function cmd_import_log_can_exec(ByVal e) As Boolean
		Return True
	End Function

	Dim _export_log As Boolean = False

	Public Property export_log As Boolean
		Get
			Return _export_log
		End Get
		Set(value As Boolean)
			_export_log = value
			NotifyPropertyChanged("export_log")
		End Set
	End Property

	Dim _cmd_export_log As ICommand = Nothing
	Public ReadOnly Property cmd_export_log As ICommand
		Get
			If _cmd_export_log Is Nothing Then
				_cmd_export_log = New command_handler(AddressOf cmd_export_log_exec, AddressOf cmd_export_log_can_exec, Nothing, Nothing)
			End If
			Return _cmd_export_log
		End Get
	End Property

	Public Sub cmd_export_log_exec()

		' Each execution flips the flag, and the setter notifies bindings of the new value.
		export_log = Not export_log
	End Sub

	Public Function cmd_export_log_can_exec(ByVal e) As Boolean
		Return True
	End Function

	Dim _cmd_open_log_folder As ICommand = Nothing
	Public ReadOnly Property cmd_open_log_folder As ICommand
		Get
			If _cmd_open_log_folder Is Nothing Then
				_cmd_open_log_folder = New command_handler(AddressOf cmd_open_log_folder_exec, AddressOf cmd_open_log_folder_can_exec, Nothing, Nothing)
			End If
			Return _cmd_open_log_folder
		End Get
	End Property

	Public Sub cmd_open_log_folder_exec()
		' Hands appCfg.logPath to the shell, which shows a folder path in the file explorer.
		Dim p = Process.Start(appCfg.logPath)
	End Sub

	Public Function cmd_open_log_folder_can_exec(ByVal e) As Boolean
		Return True
	End Function

	Dim _status_string As String = "-"
	Public Property status_string As String
		Get
			Return _status_string
		End Get
		Set(value As String)
			_status_string = value
			NotifyPropertyChanged("status_string")
		End Set
	End Property
	Dim _operation As String = ""
	Public Property operation As String
		Get
			Return _operation
		End Get
		Set(value As String)
			_operation = value
			NotifyPropertyChanged("operation")
		End Set
	End Property
	Dim _progress As String = ""
	Public Property progress As String
		Get
			Return _progress
		End Get
		Set(value As String)
			_progress = value
			NotifyPropertyChanged("progress")
		End Set
	End Property

#End Region
#Region "Modo_Replay"

	Dim _cmd_editar_estudio As RelayCommand = Nothing
	Public ReadOnly Property cmd_editar_estudio As RelayCommand
		Get
			If _cmd_editar_estudio Is Nothing Then
				_cmd_editar_estudio = New RelayCommand(AddressOf cmd_editar_estudio_exec, AddressOf cmd_editar_estudio_can_exec)
			End If
			Return _cmd_editar_estudio
		End Get
	End Property

	Public Sub cmd_editar_estudio_exec()
		Dim w As New EditStudyWindow
		Dim hr = w.ShowDialog
	End Sub

	''' <summary>
	''' Editing and printing stay enabled only while a study record is selected.
	''' </summary>
	Public Function cmd_editar_estudio_can_exec(ByVal e) As Boolean
		Return Not (estudio_impresion Is Nothing)
	End Function

	Dim _cmd_print As RelayCommand = Nothing
	Public ReadOnly Property cmd_print As RelayCommand
		Get
			If _cmd_print Is Nothing Then
				_cmd_print = New RelayCommand(AddressOf cmd_print_exec, AddressOf cmd_print_can_exec)
			End If
			Return _cmd_print
		End Get
	End Property

	Public Sub cmd_print_exec()
		imprimir()
	End Sub

	Public Function cmd_print_can_exec(ByVal e) As Boolean
		Return Not (estudio_impresion Is Nothing)
	End Function

	Dim _printing_status As String = "-"
	''' <summary>
	''' Read-only to bindings; callers change it through set_printing_status so the notification is
	''' always raised.
	''' </summary>
	Public ReadOnly Property printing_status As String
		Get
			Return _printing_status
		End Get
	End Property

	Public Sub set_printing_status(ByVal status As String)
		_printing_status = status
		NotifyPropertyChanged("printing_status")
	End Sub

	''' <summary>
	''' This and the next two wrapper properties read and write the selected record directly, so
	''' they need estudio_impresion to be set.
	''' </summary>
	Public Property estudio_diagnostico_profesional As String
		Get
			Return estudio_impresion.diagnostico_profesional
		End Get
		Set(value As String)
			estudio_impresion.diagnostico_profesional = value
		End Set
	End Property

	Public Property estudio_nombre_paciente As String
		Get
			Return estudio_impresion.nombre_paciente
		End Get
		Set(value As String)
			estudio_impresion.nombre_paciente = value
		End Set
	End Property

	Public Property estudio_id As String
		Get
			Return estudio_impresion.record_info.nombre
		End Get
		Set(value As String)
			estudio_impresion.record_info.nombre = value
			' After the rename, registro_updated is called on the same record.
			estudio_impresion.registro_updated()
		End Set
	End Property

	Dim _estudios As New List(Of registro)
	''' <summary>
	''' Each read returns a fresh array copy, so callers cannot change the internal list;
	''' estudios_add and estudios_clear raise the change notification.
	''' </summary>
	Public ReadOnly Property estudios As registro()
		Get
			Return _estudios.ToArray
		End Get
	End Property

	Public Sub estudios_clear()
		' The selection is dropped together with the list, so no selected record outlives it.
		estudio_impresion = Nothing
		_estudios.Clear()
		NotifyPropertyChanged("estudios")

	End Sub
	''' <summary>
	''' Appends an empty record and returns it for the caller to fill in.
	''' </summary>
	Public Function estudios_add() As registro
		_estudios.Add(New registro)
		NotifyPropertyChanged("estudios")
		Return _estudios.Last
	End Function

	Dim _estudio_impresion As registro = Nothing
	''' <summary>
	''' Setting a record whose der_i is empty runs extrae_ecg then extrae_ecg_meas; a record with
	''' der_i already filled is left as is. The setter raises no change notification.
	''' </summary>
	Public Property estudio_impresion As registro
		Get
			Return _estudio_impresion
		End Get
		Set(value As registro)
			_estudio_impresion = value

			If Not _estudio_impresion Is Nothing Then
				If _estudio_impresion.der_i.Count = 0 Then
					_estudio_impresion.extrae_ecg()
					_estudio_impresion.extrae_ecg_meas()
				End If
			End If

		End Set
	End Property


#End Region

End Class
