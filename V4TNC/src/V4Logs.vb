''' <summary>
''' Appends time-stamped lines to the debug and exception logs in the Logs folder beside the
''' program, one file of each per UTC day and program.
''' </summary>
Public Module V4Logs

    Private objLogLock As New Object

    Public Sub WriteDebug(ByVal strText As String)
        WriteLog("Debug", strText)
    End Sub

    Public Sub Exception(ByVal strText As String)
        WriteLog("Exceptions", strText)
    End Sub

    Private Sub WriteLog(ByVal strLog As String, ByVal strText As String)
        SyncLock objLogLock
            Try
                File.AppendAllText(strExecutionDirectory & "Logs\" & Application.ProductName & " " & strLog & " " & Format(DateTime.UtcNow, "yyyyMMdd") & ".log", TimestampEx() & " " & strText & vbCrLf)
            Catch
                ' Nothing is logged where the Logs folder does not exist.
            End Try
        End SyncLock
    End Sub

End Module
