' Appends error entries to a daily log file in the log folder (clsSettings.LogFolder); safe to call
' from several threads at once.
Public Class clsWriteErrorLog

    Private Shared ReadOnly objLock As New Object()

    Public Shared Sub WriteLogFilethrd(ByVal strTitle As String, ByVal strStackTrace As String, ByVal iErrNumber As Integer, ByVal strMessage As String,
                                       Optional ByVal strModule As String = "", Optional ByVal strRequestId As String = "", Optional ByVal strFileName As String = "")
        If strFileName = "" Then strFileName = "ErrorLog_" & Date.Now.ToString("yyyyMMdd") & ".txt"
        Dim strEntry As String = Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & strTitle & strMessage & Environment.NewLine &
            "Error number: " & iErrNumber & " Module: " & strModule & " Request: " & strRequestId & Environment.NewLine &
            strStackTrace & Environment.NewLine
        SyncLock objLock
            Directory.CreateDirectory(clsSettings.LogFolder)
            File.AppendAllText(Path.Combine(clsSettings.LogFolder, strFileName), strEntry)
        End SyncLock
    End Sub

End Class
