' Builds a fresh SmtpServer from optional arguments and returns True or False instead of throwing,
' so callers must check the return value. The ByRef variable is replaced before any check runs. If
' the server name is blank, the method returns False, but the caller's variable already holds a
' new, unfilled SmtpServer. Blank account, password and domain strings leave those properties at
' their defaults, while the authentication, SSL and timeout arguments are always copied.
Imports MailBee.SmtpMail
Imports MailBee
Public Module SmtpDefaultInfo
    'this object builds the default server values.  Each can be overriden in another object.
    Public Function SmtpBuildDefaultServer(ByRef udtSmtpServer As SmtpServer, _
                                        Optional ByVal server As String = "", _
                                        Optional ByVal port As Integer = 25, _
                                        Optional ByVal account As String = "", _
                                        Optional ByVal password As String = "", _
                                        Optional ByVal am As MailBee.AuthenticationMethods = CType(4095, MailBee.AuthenticationMethods), _
                                        Optional ByVal ao As AuthenticationOptions = CType(0, AuthenticationOptions), _
                                        Optional ByVal sslstartup As MailBee.Security.SslStartupMode = CType(2, MailBee.Security.SslStartupMode), _
                                        Optional ByVal sp As MailBee.Security.SecurityProtocol = CType(0, MailBee.Security.SecurityProtocol), _
                                        Optional ByVal ad As String = "", _
                                        Optional ByVal timeoutMs As Integer = 10000)
        Try
            If Not udtSmtpServer Is Nothing Then udtSmtpServer = Nothing
            udtSmtpServer = New SmtpServer
            ' A name of only spaces fails here. A Nothing name also ends in False, because Trim
            ' throws inside the Try.
            If server.Trim.Length = 0 Then
                Throw New Exception("SMTP Server name is empty.")
            Else
                If server.Length > 0 Then
                    udtSmtpServer.Name = server
                End If
                ' Only zero is mapped back to 25. Any other value is passed through as given.
                If port = 0 Then
                    udtSmtpServer.Port = 25
                Else
                    udtSmtpServer.Port = port
                End If
                If account.Length > 0 Then
                    udtSmtpServer.AccountName = account
                End If
                If password.Length > 0 Then
                    udtSmtpServer.Password = password
                End If
                If ad.Length > 0 Then
                    udtSmtpServer.AccountDomain = ad
                End If
                udtSmtpServer.AuthMethods = am
                udtSmtpServer.AuthOptions = ao
                udtSmtpServer.SslMode = sslstartup
                udtSmtpServer.SslProtocol = sp
            End If
            'to overcome problem where plain and login not enabling = DIGEST-MD5 + plain + login
            If udtSmtpServer.AuthMethods = CType(8, AuthenticationMethods) Or _
               udtSmtpServer.AuthMethods = CType(16, AuthenticationMethods) Then
                ' 24 is 8 Or 16, so a value holding just one of the two flags gains the other (for
                ' example, am = 16 becomes 24). Any other value, including the default 4095, is
                ' left as it is.
                udtSmtpServer.AuthMethods = CType(24, AuthenticationMethods)
            End If
            ' Applied after the fix-up above. The value is in milliseconds and defaults to 10000.
            udtSmtpServer.Timeout = timeoutMs
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Module
