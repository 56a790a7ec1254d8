Imports System.Threading
Imports MailBee.SmtpMail
Imports Ralvaria.Email

' Usage: dotnet run --project example -- SERVER PORT FROM TO SUBJECT BODY [ATTACHMENT]
Module Program
    Function Main(ByVal args As String()) As Integer
        ' Six positional arguments are required and a seventh, the attachment path, is optional;
        ' exit code 2 marks a usage error.
        If args.Length < 6 Then
            Console.WriteLine("usage: SERVER PORT FROM TO SUBJECT BODY [ATTACHMENT]")
            Return 2
        End If
        Dim fromOk = EmailAddressCheck(args(2))
        Dim toOk = EmailAddressCheck(args(3))
        Console.WriteLine("FROM " & args(2) & ": " & fromOk)
        Console.WriteLine("TO " & args(3) & ": " & toOk)
        Dim server As SmtpServer = Nothing
        ' SmtpBuildDefaultServer fills server through its first argument and returns whether it
        ' accepted the settings; CInt throws on a non-numeric port.
        Dim serverOk = SmtpBuildDefaultServer(server, args(0), CInt(args(1)))
        Console.WriteLine("Server " & args(0) & ":" & args(1) & ": " & serverOk)
        ' Plain And is used here, but all three checks have already run and printed their results,
        ' so the user sees every failing part before exit code 1.
        If Not (fromOk And toOk And serverOk) Then
            Console.WriteLine("Not sent: check the addresses and the server.")
            Return 1
        End If
        ' An empty string means no attachment.
        Dim attachment = If(args.Length > 6, args(6), "")
        Using mailer As New cSendMailThreaded(server, args(2), args(3), args(4), args(5), 1, Nothing, False, attachment)
            AddHandler mailer.MailStatus, Sub(m, s) Console.WriteLine(s)
            ' False starts the send on another thread, so MailStatus is raised from that thread
            ' and the wait below is needed.
            mailer.SendMail(False)
            ' This waits with no timeout; Completed is set only after the status event, so the
            ' message has been printed by then.
            SpinWait.SpinUntil(Function() mailer.Completed)
            Console.WriteLine("Succeeded: " & mailer.Succeeded)
            Return If(mailer.Succeeded, 0, 1)
        End Using
    End Function
End Module
