Imports System.IO
Imports System.Threading
Imports MailBee.SmtpMail
Imports Ralvaria.Email
Imports Xunit

Public Class MailTests
    ''' <summary>
    ''' Every test mails through localhost:2525; the assertion stops the test early if the server
    ''' settings are refused.
    ''' </summary>
    Private Shared Function NewMailer(Optional ByVal bDebug As Boolean = False, Optional ByVal sAttachment As String = "") As cSendMailThreaded
        Dim server As SmtpServer = Nothing
        Assert.True(SmtpBuildDefaultServer(server, "localhost", 2525))
        Return New cSendMailThreaded(server, "from@example.com", "to@example.com", "Subject", "<p>Body</p>", 1, Nothing, bDebug, sAttachment)
    End Function

    <Fact>
    Public Sub SmtpBuildDefaultServerFillsServerOrRefusesEmptyName()
        Dim server As SmtpServer = Nothing
        Assert.True(SmtpBuildDefaultServer(server, "mail.example.com", 0, "user", "secret",
                                           MailBee.AuthenticationMethods.Plain, ad:="DOMAIN", timeoutMs:=5000))
        Assert.Equal("mail.example.com", server.Name)
        ' The port passed was 0, and the server ends with 25.
        Assert.Equal(25, server.Port)
        Assert.Equal("user", server.AccountName)
        Assert.Equal("secret", server.Password)
        Assert.Equal("DOMAIN", server.AccountDomain)
        ' Only Plain (8) was passed, yet Login (16) is added too: 8 + 16 = 24.
        Assert.Equal(CType(24, MailBee.AuthenticationMethods), server.AuthMethods)
        Assert.Equal(5000, server.Timeout)

        ' A name of only whitespace is refused.
        Assert.False(SmtpBuildDefaultServer(server, "  "))
    End Sub

    <Fact>
    Public Sub EmailAddressCheckAcceptsOnlyWellFormedAddresses()
        Assert.True(EmailAddressCheck("someone@example.com"))
        Assert.False(EmailAddressCheck(""))
        ' Nothing gives False instead of an exception.
        Assert.False(EmailAddressCheck(Nothing))
        Assert.False(EmailAddressCheck("not an address"))
    End Sub

    <Fact>
    Public Sub SynchronousSendReportsLicenceRefusalOnCallersThreadAndLogsIt()
        ' The file is deleted so that the read at the end finds only this run's entries;
        ' bDebug:=True is what makes the refusal reach log.txt.
        If File.Exists("log.txt") Then File.Delete("log.txt")
        Dim statuses As New List(Of String)
        Dim handlerThread = -1
        Using mailer = NewMailer(bDebug:=True)
            AddHandler mailer.MailStatus,
                Sub(m, s)
                    handlerThread = Environment.CurrentManagedThreadId
                    ' The event fires before Completed is set, so handlers see the send still
                    ' running.
                    Assert.False(m.Completed)
                    statuses.Add(s)
                End Sub
            mailer.SendMail()
            Assert.Equal(Environment.CurrentManagedThreadId, handlerThread)
            Assert.Single(statuses)
            ' The status text is the exception message from Smtp.Send prefixed with "Error Sending
            ' E-mail: ", and ErrorString keeps the same text.
            Assert.Contains("Error Sending E-mail: The license key is not valid.", statuses(0))
            Assert.Equal(statuses(0), mailer.ErrorString)
            Assert.True(mailer.Completed)
            Assert.False(mailer.Succeeded)
        End Using
        Assert.Contains("The license key is not valid.", File.ReadAllText("log.txt"))
    End Sub

    <Fact>
    Public Sub AsynchronousSendReportsFromAnotherThreadAndStartsOnlyOnce()
        Dim handlerThread = -1
        Using mailer = NewMailer()
            AddHandler mailer.MailStatus, Sub(m, s) handlerThread = Environment.CurrentManagedThreadId
            ' Waiting up to ten seconds keeps a hung send from blocking the test run.
            mailer.SendMail(False)
            Assert.True(SpinWait.SpinUntil(Function() mailer.Completed, 10000))
            Assert.NotEqual(-1, handlerThread)
            Assert.NotEqual(Environment.CurrentManagedThreadId, handlerThread)
            Assert.False(mailer.Succeeded)
            ' A mailer can start its send only once, so a second call throws.
            Assert.Throws(Of ThreadStateException)(Sub() mailer.SendMail(False))
        End Using
    End Sub

    <Fact>
    Public Sub TimeStampUsesTheTwentyFourHourClock()
        ' Moves local time to mid-afternoon, where a 12-hour stamp would read twelve hours early.
        Dim k = 15 - Date.UtcNow.Hour
        ' k runs from -8 to 15, and 15 becomes -9. With UTC hour 3, k = 12 and TZ is "Etc/GMT-12",
        ' which is UTC+12, so local time reads 15.
        If k > 14 Then k -= 24
        Environment.SetEnvironmentVariable("TZ", "Etc/GMT" & If(k > 0, "-", "+") & Math.Abs(k))
        ' Cached zone data is cleared so that Date.Now picks up the new TZ.
        TimeZoneInfo.ClearCachedData()
        Try
            ' The one-second margin keeps the lower bound from failing on the time taken between
            ' these calls.
            Dim before = Date.Now.AddSeconds(-1)
            Using mailer = NewMailer()
                Assert.InRange(Date.ParseExact(mailer.TimeStamp, "yyyyMMddHHmmssfff", Globalization.CultureInfo.InvariantCulture), before, Date.Now)
            End Using
        Finally
            ' Finally restores the zone even when the assertion fails, so later tests run in the
            ' machine's own zone.
            Environment.SetEnvironmentVariable("TZ", Nothing)
            TimeZoneInfo.ClearCachedData()
        End Try
    End Sub

    <Fact>
    Public Sub MissingAttachmentMakesConstructorThrow()
        ' A fresh GUID in the temp folder names a file that does not exist; ThrowsAny also accepts
        ' subclasses such as FileNotFoundException.
        Assert.ThrowsAny(Of IOException)(Function() NewMailer(sAttachment:=Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())))
    End Sub
End Class
