' Sends one email either through Outlook automation or directly over SMTP, as chosen by a flag in
' SendMail. The SMTP path builds an HTML MailMessage with one To address, optional CC and BCC, and
' at most one attachment read wholly into memory. It then sends the message with the given
' credentials and disposes both the message and the client whether or not the send succeeds.
Option Compare Text
Option Strict Off
Imports System.Net.Mail


Imports System.IO
Namespace EnviarMaiSM
Public Class clsSendMail

    Shared Function SendMail(ByVal strOrigen As String, ByVal strDestinatario As String, _
                ByVal strAsunto As String, ByVal strMsg As String, _
                ByVal usuario As String, ByVal Clave As String, _
                ByVal smtp As String, ByVal Adjunto As String, _
                ByVal CC As String, ByVal CCO As String, ByVal UsarOutlook As Boolean) As Boolean

        ' The Outlook branch ignores sender, credentials, server, CC and BCC, and passing False
        ' leaves the message open in Outlook without sending it.
        If UsarOutlook Then
            Return clsSendMailOutlook.SendMailOutlook2010(strDestinatario, strAsunto, strMsg, Adjunto, False)
        End If

        Return SendEMailSMTP(strOrigen, strDestinatario, strAsunto, strMsg, usuario, Clave, smtp, Adjunto, CC, CCO)

    End Function


    ' Send email using System.Net, ala microsoft
    Shared Function SendEMailSMTP(ByVal strOrigen As String, ByVal strDestinatario As String, _
                   ByVal strAsunto As String, ByVal strMsg As String, _
                   ByVal usuario As String, ByVal Clave As String, _
                   ByVal smtp As String, ByVal Adjunto As String, _
                   ByVal CC As String, ByVal CCO As String) As Boolean

        Dim SmtpMail As SmtpClient
        Dim MailMsg As MailMessage = New MailMessage()
        MailMsg.To.Add(New MailAddress(strDestinatario))
        MailMsg.From = New MailAddress(strOrigen)
        MailMsg.Subject = strAsunto
        MailMsg.Body = strMsg
        MailMsg.IsBodyHtml = True
        If CC <> "" Then
            MailMsg.CC.Add(CC)
        End If
        If CCO <> "" Then
            MailMsg.Bcc.Add(CCO)
        End If


        If Adjunto <> "" Then
            Dim attachmentName As String

            Dim fileData As Byte() = _
                 FileIO.FileSystem.ReadAllBytes(Adjunto)

            Dim buffer As MemoryStream = _
                 New MemoryStream(fileData)

            buffer.Position = 0

            Dim pos As Long

            ' InStrRev gives the 1-based position of the last backslash while Substring is
            ' 0-based, so Substring(pos) starts just after it: "C:\docs\a.pdf" gives pos 8 and the
            ' name "a.pdf", and a path with no backslash is used whole.
            pos = InStrRev(Adjunto, "\", -1, CompareMethod.Text)

            If pos = 0 Then
                attachmentName = Adjunto
            Else
                attachmentName = Adjunto.Substring(pos)
            End If

            ' The content type is always application/pdf whatever the file's extension.
            Dim attachment As Net.Mail.Attachment = _
                 New Net.Mail.Attachment(buffer, attachmentName, "application/pdf")

            attachment.ContentDisposition.FileName = attachmentName
            MailMsg.Attachments.Add(attachment)

        End If

        SmtpMail = New SmtpClient(smtp)
        SmtpMail.Credentials = New Net.NetworkCredential(usuario, Clave)

        Try

            SmtpMail.Send(MailMsg)
            Return True

        Catch ex As Exception
            ' Callers receive a new Exception with the original message and the original's inner
            ' exception, not the caught exception itself.
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            MailMsg.Dispose()
            SmtpMail.Dispose()
        End Try

    End Function



End Class
End Namespace
