' Holds one SSH.NET session at a time: Connect replaces any earlier one, ExecuteCommand runs
' commands over it, Disconnect releases it.
Imports Renci.SshNet

Public Class SshMikrotik
    Private sshClient As SshClient

    Public Function Connect(host As String, username As String, password As String, Optional port As Integer = 22) As Boolean
        Try
            ' Disposing the previous client first keeps a reconnect from leaving an old session
            ' open.
            Disconnect()
            sshClient = New SshClient(host, port, username, password)
            sshClient.Connect()
            Return sshClient.IsConnected
        Catch ex As Exception
            Disconnect()
            Return False
        End Try
    End Function

    Public Function ExecuteCommand(command As String) As String
        Try
            Using cmd = sshClient.RunCommand(command)
                Return cmd.Result
            End Using
        Catch ex As Exception
            ' Failures, including calls before Connect, return text starting "ERROR: " instead of
            ' throwing.
            Return "ERROR: " & ex.Message
        End Try
    End Function

    Public Sub Disconnect()
        ' Repeated calls do nothing once the field is Nothing.
        If sshClient IsNot Nothing Then
            If sshClient.IsConnected Then sshClient.Disconnect()
            sshClient.Dispose()
            sshClient = Nothing
        End If
    End Sub
End Class
