Imports System.IO

''' <summary>
''' Writes errors to the error log file that the messages ask the user to check: error.log beside
''' the running program.
''' </summary>
Public Class clsErrorLog
    Public Shared ReadOnly Property LogFile() As String
        Get
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "error.log")
        End Get
    End Property

    ''' <summary>
    ''' Appends the time, psText and the exception to the log. It never throws: a log that cannot
    ''' be written is given up.
    ''' </summary>
    Public Sub errLog(ByVal pex As Exception, ByVal psText As String)
        Try
            File.AppendAllText(LogFile, Now.ToString("yyyy/MM/dd HH:mm:ss") & " " & psText & vbCrLf & pex.ToString & vbCrLf)
        Catch ex As Exception
        End Try
    End Sub
End Class
