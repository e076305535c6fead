' Stand-in for the commercial PowerTCP SecureMail component (Dart.PowerTCP.SecureMail), which
' can't be had here: the SMTP and POP clients that AutoSender calls, handing on to MailKit.

Public Enum Security
    None
End Enum

Public Class ProgressEventArgs
    Inherits EventArgs
    Public Property Length As Long
    Public Property Position As Long
End Class

Public Class SmtpEventArgs
    Inherits EventArgs
    Public Property Exception As Exception
End Class

''' <summary>Sends a message on a background thread, raising Progress and then EndSend.</summary>
Public Class Smtp
    Implements IDisposable, ITransferProgress
    Public Property Security As Security
    Public Property Server As String
    Public Property ServerPort As Integer = 25
    Public Property Username As String = ""
    Public Property Password As String = ""
    Public Property TimeOut As Integer = 100000
    Public Event Progress As EventHandler(Of ProgressEventArgs)
    Public Event EndSend As EventHandler(Of SmtpEventArgs)

    Public Sub BeginSend(ByVal message As MessageStream, ByVal state As Object)
        Dim worker As New Thread(Sub() Send(message))
        worker.IsBackground = True
        worker.Start()
    End Sub

    Private Sub Send(ByVal message As MessageStream)
        Dim result As New SmtpEventArgs
        Try
            Using client As New SmtpClient()
                client.Timeout = TimeOut
                client.Connect(Server, ServerPort, SecureSocketOptions.None)
                If Username <> "" Then client.Authenticate(Username, Password)
                client.Send(message.ToMimeMessage(), progress:=Me)
                client.Disconnect(True)
            End Using
        Catch ex As Exception
            result.Exception = ex
        End Try
        RaiseEvent EndSend(Me, result)
    End Sub

    Private Sub Report(ByVal bytesTransferred As Long, ByVal totalSize As Long) Implements ITransferProgress.Report
        RaiseEvent Progress(Me, New ProgressEventArgs With {.Length = totalSize, .Position = bytesTransferred})
    End Sub

    Private Sub Report(ByVal bytesTransferred As Long) Implements ITransferProgress.Report
        RaiseEvent Progress(Me, New ProgressEventArgs With {.Length = bytesTransferred, .Position = bytesTransferred})
    End Sub

    Public Sub Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

''' <summary>POP3 login and logout, for POP before SMTP.</summary>
Public Class Pop
    Implements IDisposable
    Private ReadOnly client As New Pop3Client()

    Public Sub Login(ByVal server As String, ByVal user As String, ByVal password As String)
        client.Connect(server, 110, SecureSocketOptions.None)
        client.Authenticate(user, password)
    End Sub

    Public Sub Logout()
        client.Disconnect(True)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        client.Dispose()
    End Sub
End Class
