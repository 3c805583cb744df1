Imports System.Text

Public Class serialPortEnumerator
    Private Declare Function RegEnumValue Lib "advapi32.dll" Alias "RegEnumValueA" ( _
        ByVal hKey As IntPtr, _
        ByVal dwIndex As Integer, _
        ByVal lpValueName As String, _
        ByRef lpcbValueName As Integer, _
        ByVal lpReserved As IntPtr, _
        ByRef lpType As Integer, _
        ByRef lpData As Byte, _
        ByRef lpcbData As Integer) As Integer

    Private Declare Function RegOpenKey Lib "advapi32.dll" Alias "RegOpenKeyA" ( _
        ByVal hKey As IntPtr, _
        ByVal lpSubKey As String, _
        ByRef phkResult As IntPtr) As Integer

    Private Declare Function RegCloseKey Lib "advapi32.dll" ( _
        ByVal hKey As IntPtr) As Integer

    Const HKEY_LOCAL_MACHINE As Integer = &H80000002
    Const ERROR_NO_MORE_ITEMS As Short = 259

    ''' <summary>
    ''' Each value under HKLM\Hardware\DEVICEMAP\SERIALCOMM holds a port name as its data. Only the
    ''' data is returned and value names are ignored. On any exception the ports gathered so far are
    ''' returned, and an empty array if the key cannot be opened.
    ''' </summary>
    Shared Function GetSerialPorts() As String()
        ' Array that contains the serial port names.
        Dim aryReturnedPorts As List(Of String)
        aryReturnedPorts = New List(Of String)

        ' Open the HKEY that contains the serial port information
        ' for enumeration.
        ' Handles are pointer-sized, so a 64-bit process gets the whole handle.
        Dim lKey As IntPtr
        Try
            Dim lIndex As Integer
            Dim sName As String
            Dim sData As String
            Dim lCountValue As Integer
            Dim lCountData As Integer

            lIndex = 0
            If (RegOpenKey(New IntPtr(HKEY_LOCAL_MACHINE), _
                "Hardware\DEVICEMAP\SERIALCOMM", lKey) = 0) Then

                ' Initialize the return value names.
                sName = Space(255)

                ' Initialize the count variables.
                lCountValue = 255
                ' The buffer has 256 bytes but 255 is passed, leaving one byte spare.
                lCountData = 255
                Dim bDataArray(0 To 255) As Byte

                ' Enumerate the registry key.
                Do While RegEnumValue(lKey, lIndex, _
                    sName, lCountValue, IntPtr.Zero, _
                    0, bDataArray(0), lCountData) <> ERROR_NO_MORE_ITEMS

                    If lCountData > 0 Then
                        ' Registry strings include a terminating null, which is dropped here. For
                        ' example, "COM3" arrives as 5 bytes and becomes 4.
                        If bDataArray(lCountData - 1) = CType(0, Byte) Then
                            lCountData -= 1
                        End If

                        ' Save the chars to a string.
                        sData = Encoding.UTF8.GetString(bDataArray, 0, lCountData)

                        ' Record the names to an array.
                        aryReturnedPorts.Add(sData)

                    End If
                    lIndex += 1

                    ' Initialize the return value names and the count variables.
                    sName = Space(255)
                    ' RegEnumValue overwrites both counts with the lengths it wrote. They must be
                    ' reset to the buffer sizes before each call, or later names would be cut
                    ' short.
                    lCountValue = 255
                    lCountData = 255
                Loop

                ' Close the HKEY.
                RegCloseKey(lKey)
            End If
        Catch ex As Exception
        End Try

        Return aryReturnedPorts.ToArray()
    End Function
End Class
