<Collection("Programa")>
Public Class CorreosTests

    Public Shared Function Ficheros(programa As Programa, carpeta As String) As String()
        Dim ruta = Path.Combine(programa.Carpeta, carpeta)
        Return If(Directory.Exists(ruta), Directory.GetFiles(ruta).Select(Function(f) Path.GetFileName(f)).ToArray(), {})
    End Function

    Public Shared Function Log(programa As Programa) As String
        Return File.ReadAllText(Path.Combine(programa.Carpeta, "Logs", Format(Now, "yyyyMMdd") & ".log"))
    End Function

    <Fact>
    Public Sub UnMailtoSaleConSuAdjuntoYCopiaYQuedaEnEnviado()
        Using programa As New Programa("EnviarMailAdmin=False")
            programa.Dejar("uno", "From:de@localhost", "para@localhost", "Asunto:Re: hola", "CC:copia@localhost", "CCO:", "", "", "", "Mensaje:<b>Cuerpo</b>")
            programa.Iniciar()
            Assert.True(Esperar(Function() Ficheros(programa, "Enviado").Length = 2))
            Dim correo = Assert.Single(Correos())
            Assert.Contains("Subject: Re: hola", correo)
            Assert.Contains("X-RcptTo: para@localhost, copia@localhost", correo)
            Assert.Contains("filename=uno.txt", correo)
            Assert.Contains("<b>Cuerpo</b>", correo)
            Assert.All(Ficheros(programa, "Enviado"), Sub(f) Assert.Matches("^[0-9a-f-]{36}\.uno\.(mailto|txt)$", f))
            Assert.Contains("uno.txt" & vbTab & "File" & vbTab & "para@localhost" & vbTab & "0", Log(programa))
        End Using
    End Sub

    <Fact>
    Public Sub UnMailtoConMalaDireccionAcabaEnFallidosConSuError()
        Using programa As New Programa("EnviarMailAdmin=False")
            programa.Dejar("dos", "From:de@localhost", "To:no es una direccion", "Asunto:Mal", "CC:", "CCO:", "", "", "", "Mensaje:x")
            programa.Iniciar()
            Assert.True(Esperar(Function() Ficheros(programa, "Fallidos").Length = 2))
            Assert.Equal({"dos.mailto", "dos.txt"}, Ficheros(programa, "Fallidos").OrderBy(Function(f) f))
            Assert.Matches(":Error: .*" & vbTab & "1", Log(programa))
            Assert.Empty(Correos())
        End Using
    End Sub

    <Fact>
    Public Sub ElMailAlAdministradorLlegaUnaVez()
        Using programa As New Programa("MailDiario=admin@localhost", "Empresa=ACME", "TestMailFrom=de@localhost")
            programa.Iniciar()
            Assert.True(Esperar(Function() Ventanas("procesos: 4$").Length = 1))
            Dim correo = Assert.Single(Correos())
            Assert.Contains("Subject: SERVIDOR MAIL OK en:ACME", correo)
            Assert.Contains("X-RcptTo: admin@localhost", correo)
        End Using
    End Sub

    <Fact>
    Public Sub UnEnvioFallidoSeAnotaYSeAvisaAlMailDeErrores()
        Using programa As New Programa("MailDiario=mal direccion", "MailError=errores@localhost", "TestMailFrom=de@localhost")
            programa.Iniciar()
            Assert.True(Esperar(Function() Correos().Length = 1))
            Assert.Contains("Subject: Error en servidor envio mails a:mal direccion", Correos()(0))
            Assert.Contains("X-RcptTo: errores@localhost", Correos()(0))
            Assert.Contains("Error al enviar mail Sql Server" & vbTab & "mal direccion" & vbTab & "1", Log(programa))
        End Using
    End Sub

    <Fact>
    Public Sub DetenerParaLasRondasEIniciarLasReanuda()
        Using programa As New Programa("EnviarMailAdmin=False")
            programa.Iniciar()
            Assert.True(Esperar(Function() Ventanas("procesos: 2$").Length = 1))
            Pulsar("^Detener$")
            Dim parado = Xdotool("search --name ""procesos: "" getwindowname")
            Threading.Thread.Sleep(2500)
            Assert.Equal(parado, Xdotool("search --name ""procesos: "" getwindowname"))
            Pulsar("^Iniciar servicio")
            Assert.True(Esperar(Function() Xdotool("search --name ""procesos: "" getwindowname") <> parado))
        End Using
    End Sub
End Class
