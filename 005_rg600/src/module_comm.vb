' Reassembles frames arriving on the serial port i_port, decodes an ECG record from them and
' answers each completed frame with an acknowledgement. Bytes from newDataArrived go to
' processNewData, which grows frameData one byte at a time: an A5 5A A5 5A header, a little-endian
' total length, two uninterpreted bytes, a little-endian frame number, then the body up to that
' length. A handshake frame starts a session, a patient-info frame creates the record r that later
' frames fill in, and ECG data may span several frames through the receiving_* counters.
Imports System.IO
Imports comunicaciones

Module module_comm
	Public WithEvents i_port As serialPort

	''' <summary>
	''' Every state, whatever its value, drops the partly assembled frame, so bytes from before a
	''' port change are never joined to later ones.
	''' </summary>
	Private Sub i_port_portStateChanged(newState As portState.PORT_STATES) Handles i_port.portStateChanged
		Select Case newState
			Case Else
				frameData.Clear()
		End Select
	End Sub
	Private Sub i_port_newDataArrived(bytesRecibidos() As Byte, cantidad As Integer) Handles i_port.newDataArrived
		If cantidad < 1 Then
			Return
		End If
		processNewData(bytesRecibidos, cantidad)
	End Sub


	''' <summary>
	''' Bytes of the frame being assembled; its Count is the parser state, so clearing it restarts
	''' the header search.
	''' </summary>
	Private frameData As New List(Of Byte)
	''' <summary>
	''' One entry per accepted frame of the session; its Count is compared with each frame number to
	''' recognise repeats.
	''' </summary>
	Public received_data As New List(Of Object)

	''' <summary>
	''' Header followed by the frame number, low byte first: 258 gives A5 5A A5 5A 02 01.
	''' </summary>
	Private Function answer(count As UInt16) As Byte()
		Dim answer_00 As New List(Of Byte) From {&HA5, &H5A, &HA5, &H5A, CByte(count And &HFF), CByte((count >> 8) And &HFF)}

		Return answer_00.ToArray()
	End Function
	''' <summary>
	''' Bytes still owed to the ECG data or measurement buffer by a transfer spanning frames; each
	''' later new frame pays from its byte 10 to its third-last byte.
	''' </summary>
	Public receiving_ecg_data As Integer = 0
	Public receiving_ecg_meas_data As Integer = 0

	Public Sub processNewData(rxBuffer As Byte(), cantidad As Integer, Optional transmit_response As Boolean = True)
		' Statics keep their values between calls, so a frame split over several serial reads
		' continues where it stopped, and r stays the current record across frames.
		Static frame_length As UInt16 = 0
		Static frame_number As UInt16 = 0
		Static r As registro = Nothing
		Static log_file As StreamWriter
		Static closeLogFile As Boolean = False

		Try
			For i As Integer = 0 To cantidad - 1
				If i > rxBuffer.GetUpperBound(0) Then Exit For

				Select Case frameData.Count
					Case 0
						' While empty, any byte other than A5 is skipped, so noise before a frame
						' is dropped.
						If rxBuffer(i) = &HA5 Then
							frameData.Add(rxBuffer(i))
							Continue For
						End If
					Case 1
						If rxBuffer(i) = &H5A Then
							frameData.Add(rxBuffer(i))
							Continue For
						Else
							frameData.Clear()
							Continue For
						End If
					Case 2
						If rxBuffer(i) = &HA5 Then
							frameData.Add(rxBuffer(i))
							Continue For
						Else
							frameData.Clear()
							Continue For
						End If
					Case 3
						If rxBuffer(i) = &H5A Then
							frameData.Add(rxBuffer(i))
							Continue For
						Else
							frameData.Clear()
							Continue For
						End If
					' Length, low byte first: 40 00 gives 64, so the frame completes when 64 bytes
					' are held.
					Case 4
						frameData.Add(rxBuffer(i))
						frame_length = rxBuffer(i)

						Continue For
					Case 5
						frameData.Add(rxBuffer(i))
						frame_length += rxBuffer(i) * 256
						' The length includes the 10 header bytes. Anything under 11 could never
						' be matched at Count = frame_length, so the bytes would pile up without end.
						If frame_length < 11 Then
							frameData.Clear()
						End If

						Continue For
					Case 6
						frameData.Add(rxBuffer(i))

						Continue For
					Case 7
						frameData.Add(rxBuffer(i))

						Continue For
					Case 8
						frameData.Add(rxBuffer(i))
						frame_number = rxBuffer(i)

						Continue For
					Case 9
						frameData.Add(rxBuffer(i))
						frame_number += rxBuffer(i) * 256

						Continue For
					Case Else
						frameData.Add(rxBuffer(i))
						If frameData.Count = frame_length Then
							' A number not above the stored count is a repeat: it is still
							' acknowledged below but not decoded or stored again.
							If frame_number > received_data.Count Then
								' This runs before the dispatch, so a frame that starts a transfer
								' is not also counted as continuation. The last two bytes are
								' never copied: a 64-byte frame supplies bytes 10 to 61, 52 in
								' all.
								If receiving_ecg_data > 0 Then
									For j As Integer = 10 To frameData.Count - 3
										If receiving_ecg_data = 0 Then Exit For
										r.ecg_data_buffer.Add(frameData(j))

										receiving_ecg_data -= 1
									Next
								End If
								If receiving_ecg_meas_data > 0 Then
									For j As Integer = 10 To frameData.Count - 3
										If receiving_ecg_meas_data = 0 Then Exit For
										r.ecg_meas_data_buffer.Add(frameData(j))

										receiving_ecg_meas_data -= 1
									Next
								End If

								' Command frames carry 68 10 at bytes 10 and 11 and the
								' sub-command at byte 12.
								Select Case frameData(10)
									Case &H68
										If frameData.Count > 12 AndAlso frameData(11) = &H10 Then
											Select Case frameData(12)
												Case &H8
													module_log.log_add(loc.GetString("handshake_communication_begins"))
													' Clearing before this frame is added below makes
													' the handshake frame the first entry, so the next
													' frame needs number 2 or more.
													received_data.Clear()
													' A transfer cut short in the previous session adds nothing to this one.
													receiving_ecg_data = 0
													receiving_ecg_meas_data = 0

													' The previous log, if any, is closed; the new name
													' is built from local year, month, day, hour, minute
													' and second.
													If ViewModel.export_log Then
														If log_file IsNot Nothing Then log_file.Close()
														log_file = New StreamWriter(Path.Combine(appCfg.logPath,
															String.Format("record {0:0000}{1:00}{2:00}-{3:00}{4:00}{5:00}.txt", Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, Now.Second)), False, Text.Encoding.UTF8, 1000)
														closeLogFile = False
													End If
												Case &H9
													module_log.log_add(loc.GetString("handshake_communication_ends"))
													received_data.Clear()
													' The log is closed only after this end frame has
													' been written below.
													closeLogFile = True

												Case &H1
													module_log.log_add(loc.GetString("downloading_patient_info"))
													' Creates the record later sub-commands write into;
													' until this has run once, r is Nothing and those
													' sub-commands land in the outer Catch.
													r = ViewModel.estudios_add()

													With r.patient_info
														.age_years = frameData(17)
														.gender = frameData(18)
														.height_cm = frameData(19)
														.weight_kg = frameData(20)
														.medication = frameData(21)
														r.registro_updated()
														module_log.log_add(String.Format(loc.GetString("patient_info"), .age_years, loc.GetString(System.Enum.GetName(GetType(patient_info.GENDER_ENUM), .gender)), .height_cm, .weight_kg))
													End With

												Case &H2
													module_log.log_add(loc.GetString("downloading_record_info"))
													With r.record_info
														' Two digits each from bytes 25, 23 and 24, three
														' from the 16-bit value at 27, then the last digit
														' is cut: 05, 0C, 1F and 123 give 051231123, then
														' 05123112.
														.number = String.Format("{0:D2}{1:D2}{2:D2}{3:D3}", frameData(25), frameData(23), frameData(24), BitConverter.ToInt16(frameData.ToArray(), 27))
														.number = .number.Remove(.number.Count - 1, 1)
														' The day used below is taken from the first two
														' characters of that number, not from the received
														' byte. If it is invalid, the Catch falls back to day 1.
														frameData(19) = Val(.number.Substring(0, 2))
														Try
															' Year is 2000 plus the 16-bit value at 21, month
															' byte 20, hours byte 18, minutes byte 17, seconds
															' zero.
															.date_time = New DateTime(2000S + BitConverter.ToUInt16(frameData.ToArray(), 21), frameData(20), frameData(19), frameData(18), frameData(17), 0)
														Catch ex As Exception
															.date_time = New DateTime(2000S + BitConverter.ToUInt16(frameData.ToArray(), 21), frameData(20), 1, frameData(18), frameData(17), 0)
														End Try
														' Thirty bytes of name; anything outside printable
														' ASCII, such as NUL padding, is then removed.
														.nombre = Text.Encoding.UTF8.GetString(frameData.ToArray(), 29, 30)
														.nombre = Text.RegularExpressions.Regex.Replace(.nombre, "[^\u0020-\u007E]", String.Empty)
														.lead_type = frameData(59)
														.lead_count = frameData(60)
														r.registro_updated()
														module_log.log_add(String.Format(loc.GetString("record_info"), .number, .date_time, .nombre))
													End With

												Case &H3
													module_log.log_add(loc.GetString("downloading_ecg_description"))
													With r.ecg_description
														.total_record_size = BitConverter.ToUInt32(frameData.ToArray(), 17)
														' The mask keeps bytes 17 to 19 only; byte 20 is the
														' low byte of the length in seconds.
														.total_record_size = .total_record_size And &HFFFFFF
														.record_len_seconds = BitConverter.ToUInt16(frameData.ToArray(), 20)
														.sampling_freq = BitConverter.ToUInt16(frameData.ToArray(), 22)
														.adc_resolution_bits = frameData(24)
														.adc_resolution = BitConverter.ToUInt32(frameData.ToArray(), 25)
														.magnification = BitConverter.ToUInt16(frameData.ToArray(), 29)

														r.registro_updated()
														module_log.log_add(String.Format(loc.GetString("ecg_description"), .total_record_size, .record_len_seconds, .sampling_freq, .adc_resolution_bits, .adc_resolution, .magnification))
													End With

												Case &H4
													module_log.log_add(loc.GetString("downloading_ecg_settings"))

													With r.ecg_settings
														.gain = frameData(17)
														.baseline_filter = frameData(18)
														.emg_fiter = frameData(19)
														.lowpass_filter = frameData(20)
														.notch_filter_enabled = frameData(21)
														.notch_filter_frequency = frameData(22)
														r.registro_updated()
														module_log.log_add(String.Format(loc.GetString("ecg_settings"), loc.GetString(System.Enum.GetName(GetType(ecg_settings.GAIN_ENUM), .gain)), loc.GetString(System.Enum.GetName(GetType(ecg_settings.BASELINE_FILTER_ENUM), .baseline_filter)), loc.GetString(System.Enum.GetName(GetType(ecg_settings.EMG_FILTER_ENUM), .emg_fiter)), loc.GetString(System.Enum.GetName(GetType(ecg_settings.LOWPASS_FILTER_ENUM), .lowpass_filter)), loc.GetString(System.Enum.GetName(GetType(ecg_settings.NOTCH_FILTER_ENABLED_ENUM), .notch_filter_enabled)), .notch_filter_frequency))
													End With

												Case &H5
													module_log.log_add(loc.GetString("downloading_ecg_data"))

													r.ecg_data_buffer.Clear()
													' Total byte count from bytes 13 to 16. This frame
													' supplies from byte 17 and the rest stays owed:
													' 1000 with a 64-byte frame copies 45 and leaves
													' 955.
													receiving_ecg_data = BitConverter.ToUInt32(frameData.ToArray(), 13)

													For j As Integer = 17 To frameData.Count - 3
														If receiving_ecg_data = 0 Then Exit For
														r.ecg_data_buffer.Add(frameData(j))

														receiving_ecg_data -= 1
													Next
												Case &H6
													module_log.log_add(loc.GetString("downloading_measurements"))

													r.ecg_meas_data_buffer.Clear()
													' Same scheme as sub-command 05, for the measurement
													' buffer.
													receiving_ecg_meas_data = BitConverter.ToUInt32(frameData.ToArray(), 13)

													For j As Integer = 17 To frameData.Count - 3
														If receiving_ecg_meas_data = 0 Then Exit For
														r.ecg_meas_data_buffer.Add(frameData(j))

														receiving_ecg_meas_data -= 1
													Next
												Case &H7
													module_log.log_add(loc.GetString("downloading_diagnosis"))

													With r.diagnosis
														' Two NUL-separated texts are expected. An empty text
														' leaves fewer entries, so two empty ones are appended.
														Dim data_dia As String() = Text.Encoding.UTF8.GetString(frameData.ToArray(), 17, frameData.Count - 17 - 2).Split(New Char() {Chr(0)}, StringSplitOptions.RemoveEmptyEntries)
														data_dia = data_dia.Concat({"", ""}).ToArray

														For j As Integer = 0 To 1
															If data_dia(j).Length > 0 Then
																Try
																	' A text made only of line feeds becomes empty here
																	' and Last then throws; the empty Catch ends the
																	' loop leaving an empty text.
																	Do While data_dia(j).Last = vbLf
																		data_dia(j) = data_dia(j).Remove(data_dia(j).Count - 1, 1)
																	Loop

																Catch ex As Exception

																End Try
															End If
															' Everything from the first blank line on is
															' dropped, unless the text starts with one.
															If data_dia(j).IndexOf(vbLf + vbLf) > 0 Then
																data_dia(j) = data_dia(j).Remove(data_dia(j).IndexOf(vbLf + vbLf))
															End If
															' Removes each line feed directly followed by a
															' closing parenthesis, together with that
															' parenthesis.
															data_dia(j) = data_dia(j).Replace(vbLf + ")", "")
														Next
														.minnesota = data_dia(0)
														.interpretacion = data_dia(1)
													End With
											End Select
										End If
								End Select

								' Stored even when no sub-command matched, so every new frame
								' raises the count.
								received_data.Add(frameData.ToArray)

								If ViewModel.export_log AndAlso log_file IsNot Nothing Then
									' Written as hyphen-separated hex such as A5-5A-A5-5A, flushed
									' at once.
									log_file.WriteLine(BitConverter.ToString(frameData.ToArray()))
									log_file.Flush()

									If closeLogFile = True Then
										log_file.Close()
										log_file = Nothing
										closeLogFile = False
									End If
								End If
							End If

							' Cleared after every complete frame, repeat or not, so the next byte
							' starts a new header search.
							frameData.Clear()

							If transmit_response = True Then
								' Repeats are acknowledged too; with transmit_response False,
								' bytes are parsed and nothing is written to i_port.
								i_port.transmit(answer(frame_number))
							End If

							' Published for every complete frame, including repeats.
							ViewModel.operation = frame_number
						End If
				End Select
			Next

		Catch ex As Exception
			' The partial frame is dropped, while the statics, the transfer counters and r keep
			' their values.
			frameData.Clear()
			Raise_Exception(ex)
		End Try
	End Sub
End Module
