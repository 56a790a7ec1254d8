' Wraps a single MailBee Smtp send so it can run on the caller's thread or on a background thread,
' keeping the outcome in fields that callers read through properties. The constructor builds the
' whole message and attaches the given server. SendMail then runs RunThread, which sends, sets the
' result text and Succeeded, raises MailStatus and finally sets Completed. Callers waiting on an
' asynchronous send should wait for Completed before reading Succeeded or ErrorString, which stays
' "In Process" until then.
Option Strict On
Imports System.Threading
Imports MailBee.SmtpMail
Public Class cSendMailThreaded
    Implements IDisposable
    Public Event MailStatus(ByVal mailer As cSendMailThreaded, ByVal sStatus As String)
    Private m_LogID As Integer = -1
    Private m_TimeStamp As String
    Private m_Completed As Boolean = False
    Private m_Succeeded As Boolean = False
    Private m_ErrorString As String = "In Process"
    Private m_SmtpServer As SmtpServer
    Private m_SmtpMailer As Smtp
    ''' <summary>
    ''' Created in the constructor but started only by an asynchronous SendMail.
    ''' </summary>
    Private m_Thread As Thread
    Private m_dsItems As DataSet
    ''' <summary>
    ''' Disposes only the mailer. The thread and the data set are not touched.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        m_SmtpMailer.Dispose()
    End Sub
    Public ReadOnly Property DSData() As DataSet
        Get
            Return m_dsItems
        End Get
    End Property
    Public ReadOnly Property LogID() As Integer
        Get
            Return Me.m_LogID
        End Get
    End Property
    Public ReadOnly Property TimeStamp() As String
        Get
            Return Me.m_TimeStamp
        End Get
    End Property
    Public ReadOnly Property Completed() As Boolean
        Get
            Return Me.m_Completed
        End Get
    End Property
    Public ReadOnly Property Succeeded() As Boolean
        Get
            Return Me.m_Succeeded
        End Get
    End Property
    Public ReadOnly Property ErrorString() As String
        Get
            Return Me.m_ErrorString
        End Get
    End Property
    Public ReadOnly Property SmtpServer() As SmtpServer
        Get
            Return Me.m_SmtpServer
        End Get
    End Property
    Public ReadOnly Property SmtpMailer() As Smtp
        Get
            Return Me.m_SmtpMailer
        End Get
    End Property
    Public Sub New(ByVal Server As SmtpServer, ByVal sFrom As String, ByVal sTo As String, ByVal sSubject As String, ByVal sBody As String, ByVal iLogID As Integer, ByVal dsItems As DataSet, Optional ByVal bDebugMailer As Boolean = False,
    Optional ByVal sAttachmentFilePath As String = "")
        Smtp.LicenseKey = "YOUR-MAILBEE-LICENSE-KEY"
        m_dsItems = dsItems
        m_LogID = iLogID
        Me.m_SmtpServer = Server
        m_ErrorString = "In Process"
        ' Captured when the object is built, not when the mail is sent, and precise to the
        ' millisecond.
        Me.m_TimeStamp = Date.Now.ToString("yyyyMMddHHmmssfff")
        Me.m_SmtpMailer = New Smtp()
        If bDebugMailer = True Then
            Me.m_SmtpMailer.Log.Enabled = True
            Me.m_SmtpMailer.Log.Filename = "log.txt"
            Me.m_SmtpMailer.Log.Format = CType(2, MailBee.LogFormatOptions)
        End If
        Me.m_SmtpMailer.Message.From.AsString = sFrom
        Me.m_SmtpMailer.Message.[To].AsString = sTo
        Me.m_SmtpMailer.Message.Subject = sSubject
        Me.m_SmtpMailer.Message.BodyHtmlText = sBody
        ' An empty or Nothing path adds no attachment.
        If Not String.IsNullOrEmpty(sAttachmentFilePath) Then
            Me.m_SmtpMailer.AddAttachment(sAttachmentFilePath)
        End If
        Me.m_SmtpMailer.SmtpServers.Add(Me.m_SmtpServer)
        ' A blank server name makes the mailer detect DNS servers instead.
        If Me.m_SmtpServer.Name.Trim.Length = 0 Then
            Me.m_SmtpMailer.DnsServers.Autodetect()
        End If
        Me.m_Thread = New Thread(AddressOf RunThread)
        ' As a background thread, it does not keep the process alive, so a send still in progress
        ' ends when the application exits.
        Me.m_Thread.IsBackground = True
    End Sub
    ''' <summary>
    ''' A .NET thread can start only once, so a second asynchronous call throws. A synchronous call
    ''' runs RunThread on the caller's thread.
    ''' </summary>
    Public Sub SendMail(Optional ByVal bSynchronous As Boolean = True)
        If bSynchronous = True Then
            Me.RunThread()
        Else
            Me.m_Thread.Start()
        End If
    End Sub
    Private Sub RunThread()
        Try
            Me.m_SmtpMailer.Send()
            ' ToShortTimeString follows the current culture, so the prefix format can vary between
            ' machines.
            Me.m_ErrorString = Now.ToShortTimeString & " : Successfully Sent E-Mail"
            m_Succeeded = True
        Catch ex As Exception
            Me.m_ErrorString = Now.ToShortTimeString & " : Error Sending E-mail: " & ex.Message
            m_Succeeded = False
        End Try
        ' When the send is asynchronous, handlers run on the worker thread. They run before
        ' Completed is set, so a handler still sees Completed as False.
        RaiseEvent MailStatus(Me, Me.m_ErrorString)
        Me.m_Completed = True
    End Sub
End Class
