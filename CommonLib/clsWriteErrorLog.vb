''' <summary>
''' Appends lines to ProcessRequest.log beside the program, and echoes them to the console. The
''' worker threads call it at once, so each write holds a lock.
''' </summary>
Public Class clsWriteErrorLog
    Private Shared ReadOnly objLock As New Object()

    Public Shared Sub WriteToLog(ByVal strMessage As String)
        Dim strLine As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & strMessage
        SyncLock objLock
            Console.WriteLine(strLine)
            File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ProcessRequest.log"), strLine & Environment.NewLine)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Logs one line of the non-empty parts, in the order given.
    ''' </summary>
    Public Shared Sub WriteLogFilethrd(ByVal strMethod As String, ByVal strStackTrace As String, ByVal strErrorNumber As String, ByVal strMessage As String, ByVal strDetail1 As String, ByVal strDetail2 As String, ByVal strDetail3 As String)
        Dim strParts() As String = {strMethod, strErrorNumber, strMessage, strDetail1, strDetail2, strDetail3, strStackTrace}
        WriteToLog(String.Join(" | ", strParts.Where(Function(s) Not String.IsNullOrEmpty(s))))
    End Sub
End Class
