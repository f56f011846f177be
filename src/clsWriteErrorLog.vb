Public Class clsWriteErrorLog
    Private Shared ReadOnly objLock As New Object()

    'Append a dated entry to ErrorLog.txt beside the application; one writer at a time
    Public Shared Sub WriteLogFilethrd(ByVal strTitle As String, ByVal strStackTrace As String, ByVal iErrNumber As Integer, ByVal strMessage As String)
        Dim strEntry As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & strTitle & " Error No : " & iErrNumber & " Message : " & strMessage & Environment.NewLine & strStackTrace & Environment.NewLine
        SyncLock objLock
            System.IO.File.AppendAllText(System.IO.Path.Combine(AppContext.BaseDirectory, "ErrorLog.txt"), strEntry)
        End SyncLock
    End Sub
End Class
