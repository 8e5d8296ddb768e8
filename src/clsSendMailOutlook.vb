' Opens a new Outlook mail item through late-bound COM and fills in the recipient, subject,
' attachment and HTML body. It sends the item only when EnvioDirecto is True; otherwise it leaves
' the item displayed for the user.
Option Compare Text
Imports System.Runtime.InteropServices.Marshal

Public Class clsSendMailOutlook


    ' Send email using MS Outlook on the machine
    Shared Function SendMailOutlook2010(ByVal strRecipient As String, ByVal strSubject As String, ByVal strBody As String, ByVal Adjunto As String, Optional EnvioDirecto As Boolean = False) As Boolean
        Dim Version As String
        Dim objOutlook, objOutlookMsg, olRecipSpec, olAttach, objNameSpace
        Dim Body As String

        ' Numeric labels mark each step so Erl can report the last one reached if Outlook throws.
        ' The body is set after Display and placed before the existing HTMLBody, with each CRLF
        ' turned into <BR> so line breaks show in HTML.
        Try

10:         objOutlook = CreateObject("Outlook.Application")
            ' Get a reference to MAPI layer
20:         objNameSpace = objOutlook.GetNamespace("MAPI")
            ' create a mail item
30:         objOutlookMsg = objOutlook.CreateItem(0)

40:         olAttach = objOutlookMsg.Attachments

50:         olRecipSpec = objOutlookMsg

60:         olRecipSpec.To = strRecipient
            ' resolve the recipientes
70:         Version = "RESOLVEALL"
80:         olRecipSpec.Recipients.ResolveAll()
90:         Version = ""

100:        olRecipSpec.Subject = strSubject

103:        If Adjunto <> "" Then
105:            olAttach.Add(Adjunto)
107:
            End If

            ' display the mail item
110:        olRecipSpec.Display()

120:        Body = Replace(strBody, vbCrLf, "<BR>")


130:        olRecipSpec.HTMLBody = Body & olRecipSpec.HTMLBody

            ' Release all objects
150:        olRecipSpec = Nothing

160:        If EnvioDirecto Then
170:
250:            objOutlookMsg.Send()
270:

            End If

280:        objOutlookMsg = Nothing
290:        objNameSpace = Nothing
300:        objOutlook = Nothing
310:        Return True

        Catch ex As Exception
            ' The message carries the last label reached through Erl, and only the inner exception
            ' of the caught error is attached.
            Throw New Exception("Error al enviar por outlook. Linea " & Erl(), ex.InnerException)
        End Try

    End Function

End Class
