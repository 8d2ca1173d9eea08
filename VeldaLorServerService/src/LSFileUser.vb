' Adapts a user to this server: incoming data and disconnects are re-raised as its own events,
' sends go out only when a connection exists, and TransferLog appends timestamped lines to a
' per-user hourly file.
Imports BELREDOR.OMSockets
Imports BELREDOR.OMCommon

Public Class LSFileUser
    Inherits BELREDOR.OMUser.User
    ''' <summary>
    ''' Shared, so log writes from all instances run one at a time, even to different files.
    ''' </summary>
    Private Shared ReadOnly _lock As New Object()
    Protected Overrides Sub OnReceived(s As OMConnection, b As Byte())
        Try
            RaiseEvent_Received(Me, b)
        Catch ex As Exception
            BELREDOR.OMCommon.Func.AppendFile("*** Error in OnReceived: " + ex.Message)
        End Try
    End Sub

    Protected Overrides Sub onDisconnected(s As OMConnection, e As EventArgs)
        RaiseEvent_Disconnected(Me, e)
        s = Nothing
    End Sub
    Public Overrides Sub Send(bSend As Byte())
        If _userConnection IsNot Nothing Then _userConnection.Send(bSend)
    End Sub
    Public Sub TransferLog(ftMode As String)


        Try


            SyncLock _lock
                ' The hour in the name starts a new file each hour, so a write at 14:05 lands in
                ' the file ending 14.txt.
                Using sw = System.IO.File.AppendText("E:\logs\omls_" & User_Id & "_" & Now.ToString("yyyyMMddHH") & ".txt")
                    sw.WriteLine(Now.ToString("HH:mm:ss") & vbTab & ftMode)

                    sw.Flush()
                    sw.Close()
                End Using

            End SyncLock
        Catch ex As System.IO.DirectoryNotFoundException
        Catch ex As Exception
        End Try

    End Sub
End Class
