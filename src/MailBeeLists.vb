Imports System.Resources
Imports MailBee
Public Module MailBeeLists
    Public authenticationMethodsArray() As AuthenticationMethods
    Public sslStartupModesArray() As MailBee.Security.SslStartupMode
    Public authenticationOptionsArray() As AuthenticationOptions
    Public securityProtocolArray() As MailBee.Security.SecurityProtocol
    Function EmailAddressCheck(ByVal emailAddress As String) As Boolean
        EmailAddressCheck = True
        Try
            'MailBee.net library no longer supports EmailAddressCheck, as per their comment as below:
            'Ultimately, you can't really determine if the email address
            'itself is valid, other than by sending a message to it.
            Dim TestAddress = New System.Net.Mail.MailAddress(emailAddress, "")
            ' Only the text is parsed; no server is contacted.
            EmailAddressCheck = True
        Catch ex As Exception
            ' Null, empty or malformed input makes the MailAddress constructor throw, so any
            ' exception means not well formed.
            EmailAddressCheck = False
        End Try
    End Function

End Module
