''' <summary>
''' Drives the built program end to end through the Programa fixture: each test writes an INI, may
''' drop a .mailto with its attachment into Envios, starts the program and polls with Esperar until
''' files move, mail reaches the Maildir or a window title changes. Results are read from the raw
''' mail text, the file names in Enviado or Fallidos, and the tab-separated lines of the day's log.
''' Tests in the Programa collection share one pair of servers, and xUnit runs a collection's tests
''' one after another rather than in parallel.
''' </summary>
<Collection("Programa")>
Public Class CorreosTests

    <Fact>
    Public Sub UnMailtoSaleConSuAdjuntoYCopiaYQuedaEnEnviado()
        Using programa As New Programa("EnviarMailAdmin=False")
            ' The recipient line here has no "To:" prefix, yet the assertion below still expects
            ' para@localhost among the recipients; the empty "CCO:" adds no one.
            programa.Dejar("uno", "From:de@localhost", "para@localhost", "Asunto:Re: hola", "CC:copia@localhost", "CCO:", "", "", "", "Mensaje:<b>Cuerpo</b>")
            programa.Iniciar()
            ' Two files means the .mailto and its attachment were both moved out of Envios.
            Assert.True(Esperar(Function() programa.Ficheros("Enviado").Length = 2))
            Dim correo As String = Assert.Single(Correos())
            Assert.Contains("Subject: Re: hola", correo)
            ' X-RcptTo lists the envelope recipients, so the CC address was actually sent to and
            ' not only named in a header.
            Assert.Contains("X-RcptTo: para@localhost, copia@localhost", correo)
            Assert.Contains("filename=uno.txt", correo)
            Assert.Contains("<b>Cuerpo</b>", correo)
            ' Each moved file keeps its own name behind a 36-character prefix of hex digits and
            ' dashes.
            Assert.All(programa.Ficheros("Enviado"), Sub(f) Assert.Matches("^[0-9a-f-]{36}\.uno\.(mailto|txt)$", f))
            ' The log line holds the attachment, the kind "File", the recipient and 0; the failure
            ' test below expects 1 in that last column.
            Assert.Contains("uno.txt" & vbTab & "File" & vbTab & "para@localhost" & vbTab & "0", programa.Log())
        End Using
    End Sub

    <Fact>
    Public Sub UnMailtoConMalaDireccionAcabaEnFallidosConSuError()
        Using programa As New Programa("EnviarMailAdmin=False")
            programa.Dejar("dos", "From:de@localhost", "To:no es una direccion", "Asunto:Mal", "CC:", "CCO:", "", "", "", "Mensaje:x")
            programa.Iniciar()
            Assert.True(Esperar(Function() programa.Ficheros("Fallidos").Length = 2))
            ' Unlike sent files, failed ones keep their plain names with no prefix.
            Assert.Equal({"dos.mailto", "dos.txt"}, programa.Ficheros("Fallidos").OrderBy(Function(f) f))
            Assert.Matches(":Error: .*" & vbTab & "1", programa.Log())
            Assert.Empty(Correos())
        End Using
    End Sub

    <Fact>
    Public Sub ElMailAlAdministradorLlegaUnaVez()
        Using programa As New Programa("MailDiario=admin@localhost", "Empresa=ACME", "TestMailFrom=de@localhost")
            programa.Iniciar()
            ' Timer=1 makes a round each second, and the window title counts rounds; waiting for
            ' round 4 and then finding a single mail shows the admin mail was not sent again in
            ' later rounds.
            Assert.True(Esperar(Function() Ventanas("procesos: 4$").Length = 1))
            Dim correo As String = Assert.Single(Correos())
            Assert.Contains("Subject: SERVIDOR MAIL OK en:ACME", correo)
            Assert.Contains("X-RcptTo: admin@localhost", correo)
        End Using
    End Sub

    <Fact>
    Public Sub UnEnvioFallidoSeAnotaYSeAvisaAlMailDeErrores()
        ' The MailDiario address is unusable, so the only mail expected is the error notice sent
        ' to MailError.
        Using programa As New Programa("MailDiario=mal direccion", "MailError=errores@localhost", "TestMailFrom=de@localhost")
            programa.Iniciar()
            Assert.True(Esperar(Function() Correos().Length = 1))
            Assert.Contains("Subject: Error en servidor envio mails a:mal direccion", Correos()(0))
            Assert.Contains("X-RcptTo: errores@localhost", Correos()(0))
            Assert.Contains("Error al enviar mail Sql Server" & vbTab & "mal direccion" & vbTab & "1", programa.Log())
        End Using
    End Sub

    <Fact>
    Public Sub DetenerParaLasRondasEIniciarLasReanuda()
        Using programa As New Programa("EnviarMailAdmin=False")
            programa.Iniciar()
            Assert.True(Esperar(Function() Ventanas("procesos: 2$").Length = 1))
            Pulsar("^Detener$")
            ' The title holding the round counter is captured once the rounds have stopped.
            Dim parado As String = Xdotool("search --name ""procesos: "" getwindowname")
            Threading.Thread.Sleep(2500)
            ' With one-second rounds, 2.5 s without a change in the title means no round ran.
            Assert.Equal(parado, Xdotool("search --name ""procesos: "" getwindowname"))
            Pulsar("^Iniciar servicio")
            Assert.True(Esperar(Function() Xdotool("search --name ""procesos: "" getwindowname") <> parado))
        End Using
    End Sub
End Class
