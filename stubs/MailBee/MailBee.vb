' Stand-in for the MailBee.NET library, which no registry here serves. It holds only the members
' that Ralvaria.Email calls. Its licence check stays in force: no key is valid for it, so every
' Send() is refused and nothing is transferred.
Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation

Namespace MailBee
    <Flags>
    Public Enum AuthenticationMethods
        Plain = 8
        Login = 16
        All = 4095
    End Enum

    Public Enum AuthenticationOptions
        None = 0
    End Enum

    Public Enum LogFormatOptions
        [Default] = 2
    End Enum
End Namespace

Namespace MailBee.Security
    Public Enum SslStartupMode
        [Default] = 2
    End Enum

    Public Enum SecurityProtocol
        [Default] = 0
    End Enum
End Namespace

Namespace MailBee.SmtpMail
    Public Class SmtpServer
        Public Property Name As String = ""
        Public Property Port As Integer
        Public Property AccountName As String
        Public Property Password As String
        Public Property AccountDomain As String
        Public Property AuthMethods As MailBee.AuthenticationMethods
        Public Property AuthOptions As MailBee.AuthenticationOptions
        Public Property SslMode As MailBee.Security.SslStartupMode
        Public Property SslProtocol As MailBee.Security.SecurityProtocol
        Public Property Timeout As Integer
    End Class

    Public Class SmtpLog
        Public Property Enabled As Boolean
        Public Property Filename As String
        Public Property Format As MailBee.LogFormatOptions
    End Class

    Public Class EmailAddress
        Public Property AsString As String
    End Class

    Public Class MailMessage
        Public ReadOnly Property From As New EmailAddress
        Public ReadOnly Property [To] As New EmailAddress
        Public Property Subject As String
        Public Property BodyHtmlText As String
    End Class

    Public Class DnsServerList
        Inherits List(Of IPAddress)

        ' Fills the list with the DNS servers of this machine's network interfaces.
        Public Sub Autodetect()
            Clear()
            For Each nic In NetworkInterface.GetAllNetworkInterfaces()
                AddRange(nic.GetIPProperties().DnsAddresses)
            Next
        End Sub
    End Class

    Public Class Smtp
        Implements IDisposable

        Public Shared Property LicenseKey As String
        Public ReadOnly Property Log As New SmtpLog
        Public ReadOnly Property Message As New MailMessage
        Public ReadOnly Property SmtpServers As New List(Of SmtpServer)
        Public ReadOnly Property DnsServers As New DnsServerList
        Private ReadOnly m_Attachments As New Dictionary(Of String, Byte())

        Public Sub AddAttachment(ByVal path As String)
            m_Attachments(IO.Path.GetFileName(path)) = File.ReadAllBytes(path)
        End Sub

        ' No key is valid for the stand-in, so the send is refused before any transfer.
        Public Sub Send()
            Const refusal As String = "The license key is not valid."
            If Log.Enabled Then File.AppendAllText(Log.Filename, refusal & Environment.NewLine)
            Throw New InvalidOperationException(refusal)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            m_Attachments.Clear()
        End Sub
    End Class
End Namespace
