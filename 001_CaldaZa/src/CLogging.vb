''' <summary>
''' Appends dated lines to the log file of the global settings; without a path nothing is written.
''' A failed write never stops the task.
''' </summary>
Friend Class CLogging

    Public Shared Sub ErrorMsgToLog(ByVal sLogFilePath As String, ByVal sMsg As String)
        MsgToLog(sLogFilePath, "ERROR", sMsg)
    End Sub

    Public Shared Sub WarningMsgToLog(ByVal sLogFilePath As String, ByVal sMsg As String)
        MsgToLog(sLogFilePath, "WARNING", sMsg)
    End Sub

    Public Shared Sub SpannedMsgToLog(ByVal sLogFilePath As String, ByVal sMsg As String)
        MsgToLog(sLogFilePath, "INFO", sMsg)
    End Sub

    Private Shared ReadOnly m_Lock As New Object

    Private Shared Sub MsgToLog(ByVal sLogFilePath As String, ByVal sLevel As String, ByVal sMsg As String)
        If String.IsNullOrEmpty(sLogFilePath) Then Return
        Try
            SyncLock m_Lock
                IO.File.AppendAllText(sLogFilePath, Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & sLevel & ": " & sMsg & Environment.NewLine)
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

End Class
