Imports System.IO

Namespace Global.TORTERIO
    ''' <summary>
    ''' Writes DefaultLog.txt in the web application's root folder, one entry a line as
    ''' "yyyy-MM-dd HH:mm:ss,fff, LEVEL, message", an exception's text on the lines after it.
    ''' </summary>
    Public Class LogHandler
        Private Shared ReadOnly m_Lock As New Object

        Public Shared Sub LogError(source As Type, message As String, Optional ex As Exception = Nothing)
            Write("ERROR", source, message, ex)
        End Sub

        Public Shared Sub LogInfo(source As Type, message As String)
            Write("INFO", source, message, Nothing)
        End Sub

        Private Shared Sub Write(level As String, source As Type, message As String, ex As Exception)
            Dim text = $"{DateTime.Now:yyyy-MM-dd HH:mm:ss,fff}, {level}, {message} ({source.Name}){Environment.NewLine}"
            If ex IsNot Nothing Then text &= ex.ToString() & Environment.NewLine
            SyncLock m_Lock
                File.AppendAllText(Path.Combine(BLL.WebServerInteractions.WebServerPath, Global.WebApi.WebCore.DefaultLog), text)
            End SyncLock
        End Sub
    End Class
End Namespace
