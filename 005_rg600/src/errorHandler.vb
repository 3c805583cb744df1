' Appends exception reports to text files under logPath. The writeLog overloads chain. The
' exception form builds a "Type.Method()" title from the throwing method. The title form names a
' new file from the current time. The last form appends a block of labelled lines and discards any
' I/O error.
Imports System.IO

Public Class errorHandler

    ''' <summary>
    ''' The path is joined to the file name with no separator added, so it needs a trailing one.
    ''' Empty means the working directory.
    ''' </summary>
    Public Property logPath As String = ""

    Public Function getExceptionTitle(ex As Exception) As String
        Return String.Format("{0}.{1}()", ex.TargetSite.DeclaringType.FullName, ex.TargetSite.Name)
    End Function
    Public Sub writeLog(ex As Exception, severity As TraceEventType, additionalInfo As String)

        Me.writeLog(getExceptionTitle(ex), ex.Message, ex.StackTrace, additionalInfo)
    End Sub
    Public Sub writeLog(title As String, msg As String, stkTrace As String, additionalInfo As String)

        ' The millisecond stamp keeps reports apart. Two reports in the same millisecond append to
        ' one file.
        Dim ahora As String = Now.ToString("yyyy_MM_dd__HH_mm_ss_fff")
        Dim filename As String = "err " & ahora & ".txt"
        writeLog(filename, title, msg, stkTrace, additionalInfo)
    End Sub
    Public Sub writeLog(filename As String, title As String, msg As String, stkTrace As String, additionalInfo As String)

        ' Errors are swallowed so logging never throws back into the caller that is already
        ' handling a failure.
        Try
            Using stream As New FileStream(logPath & filename, FileMode.Append, FileAccess.Write)
                Using writer As New StreamWriter(stream)
                    writer.Write("Title: " + title + vbCrLf)
                    writer.Write("Time: " + TimeString + vbCrLf)
                    writer.Write("Message: " + msg + vbCrLf)
                    writer.Write("StackTrace: " + stkTrace + vbCrLf)
                    writer.Write("Additional info: " + additionalInfo + vbCrLf)
                    writer.Write("Date/Time: " + System.DateTime.Now.ToString() + vbCrLf)
                    writer.Write("================================================" + vbCrLf)
                    writer.Close()
                End Using
                stream.Close()

            End Using

        Catch ex As Exception

        End Try

    End Sub

End Class
