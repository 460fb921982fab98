Imports System.Net.Mail
Public Class EmailLibrary
    ''' <summary>
    ''' Takes a string representation of HTML and sends it out as an email. NOTE: doesn't support inline images, only images on external webpages
    ''' </summary>
    ''' <param name="MailTo">The email address to send the email to</param>
    ''' <param name="MailFrom">The email address to send the email from</param>
    ''' <param name="MailSubject">The subject of the email</param>
    ''' <param name="MailMessage">The HTML of the email</param>
    ''' <param name="SMTPServer">The IP address of the SMTP server to send the email through</param>
    ''' <param name="ErrorMessage">A variable to hold any error message that might occur as a result of sending the email</param>
    ''' <param name="UserName">The User Name to use to authenticate with the SMTP Server</param>
    ''' <param name="Password">The Password to use to authenticate with the SMTP Server</param>
    ''' <param name="Attachments">A list of files to include with the email</param>
    ''' <param name="IsHTML">True if the email should be treated as HTML, else false if the email should be treated as plain text</param>
    ''' <returns>True if the email was sent successfully, else false if there was an error sending it</returns>
    Public Shared Function SendMail(ByVal MailTo As String, ByVal MailFrom As String, ByVal MailSubject As String, ByVal MailMessage As String, ByVal SMTPServer As String, ByRef ErrorMessage As String, ByVal UserName As String, ByVal Password As String, Optional ByVal Attachments As List(Of String) = Nothing, Optional IsHTML As Boolean = True, Optional MailCC As String = Nothing) As Boolean
        ' MailTo and MailCC are passed to MailAddressCollection.Add, which accepts comma-separated
        ' addresses. A malformed address or a missing attachment file throws before anything is
        ' sent. Credentials are always set, even when UserName is empty. Port and SSL are not set
        ' here, so SmtpClient's defaults apply.
        Try
            ' Disposing the message, its attachments (which Mono's MailMessage.Dispose leaves open)
            ' and the client closes the attachment files and the connection.
            Using MailObj As New MailMessage(), MailAttachments As AttachmentCollection = MailObj.Attachments, SmtpClient As New SmtpClient

                MailObj.To.Add(MailTo)

                If MailCC IsNot Nothing AndAlso MailCC <> "" Then MailObj.CC.Add(MailCC)
                MailObj.From = New MailAddress(MailFrom)
                MailObj.Subject = MailSubject
                MailObj.Body = MailMessage
                MailObj.IsBodyHtml = IsHTML

                If Attachments IsNot Nothing Then
                    For Each Attachment As String In Attachments
                        MailObj.Attachments.Add(New Attachment(Attachment))
                    Next
                End If

                SmtpClient.Host = SMTPServer
                SmtpClient.Credentials = New System.Net.NetworkCredential(UserName, Password)
                SmtpClient.Send(MailObj)

                Return True
            End Using
        Catch ex As Exception
            ' ErrorMessage receives the outermost message followed by each inner exception. Because
            ' the catch always rethrows the exception caught, this function never returns False,
            ' and callers see failures as exceptions.
            Dim InnerError As String = ""
            ErrorMessage = ex.Message
            While Not ex.InnerException Is Nothing
                InnerError &= "--------------------------------"
                InnerError &= ex.InnerException.ToString
                ex = ex.InnerException
            End While
            ErrorMessage &= InnerError

            Throw
        End Try
    End Function

End Class
