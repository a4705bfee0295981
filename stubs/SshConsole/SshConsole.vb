' Stands in for the reader's SSH console: an SSH server on 127.0.0.1 that accepts the one password login it is
' given and records each command it is sent ("exec"), answering with exit status 0.
' Usage: SshConsole.exe <port> <user> <password> <log file>
Module SshConsole
    Private ReadOnly LogLock As New Object

    Function Main(ByVal args As String()) As Integer
        If args.Length <> 4 Then
            Console.Error.WriteLine("usage: SshConsole.exe <port> <user> <password> <log file>")
            Return 2
        End If
        Dim user As String = args(1), password As String = args(2), logFile As String = args(3)
        Dim server As New Tcp.SshServer(SshSessionConfiguration.Default, New Diagnostics.TraceSource("SshConsole"))
        server.Credentials = New SshServerCredentials(New HostKey())

        AddHandler server.SessionAuthenticating,
            Sub(sender, e)
                If e.AuthenticationType = SshAuthenticationType.ClientPassword AndAlso e.Username = user AndAlso e.Password = password Then
                    e.AuthenticationTask = Task.FromResult(New ClaimsPrincipal(New ClaimsIdentity("password")))
                End If
            End Sub

        AddHandler server.ChannelOpening,
            Sub(sender, opening)
                Dim channel As SshChannel = opening.Channel
                AddHandler channel.Request,
                    Sub(s, e)
                        If e.RequestType <> "exec" Then Return
                        Dim command As String = e.Request.ConvertTo(Of CommandRequestMessage)().Command
                        SyncLock LogLock
                            File.AppendAllText(logFile, command & Environment.NewLine)
                        End SyncLock
                        Console.WriteLine(command)
                        e.IsAuthorized = True
                        e.ResponseContinuation = Function(reply) channel.CloseAsync(0UI, CancellationToken.None)
                    End Sub
            End Sub

        Dim accepting As Task = server.AcceptSessionsAsync(Integer.Parse(args(0)), IPAddress.Loopback)
        If Not accepting.IsCompleted Then Console.WriteLine("SshConsole listening on 127.0.0.1:{0}", args(0))
        accepting.Wait()
        Return 0
    End Function
End Module

' RFC 8332: an RSA host key blob is named "ssh-rsa" whichever rsa-sha2 signature was agreed (the library
' names it after the signature, which newer SSH.NET clients reject).
Class HostKey
    Inherits Algorithms.Rsa.KeyPair
    Implements Algorithms.IKeyPair

    Public Sub New()
        MyBase.New(Nothing)
    End Sub

    Public Overloads Function GetPublicKeyBytes(Optional ByVal algorithmName As String = Nothing) As Microsoft.DevTunnels.Ssh.Buffer Implements Algorithms.IKeyPair.GetPublicKeyBytes
        Return MyBase.GetPublicKeyBytes(Algorithms.Rsa.KeyAlgorithmName)
    End Function
End Class
