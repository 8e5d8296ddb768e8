<Collection("Programa")>
Public Class VentanaTests

    <Fact>
    Public Sub ArrancaConLosValoresDelIniYUnaSegundaVezTerminaEnSeguida()
        Using programa As New Programa("Usuario=usuario@localhost", "Clave=secreta", "TestMailTo=para@localhost", "TestMailFrom=de@localhost", "MailError=errores@localhost", "EnviarMailAdmin=False")
            programa.Iniciar()
            Assert.True(programa.Iniciar("otra").WaitForExit(10000))
            Assert.Single(Ventanas("^Envio MAILS"))
            Pulsar("^Enviar mail de prueba")
            Assert.True(Esperar(Function() Correos().Length = 1))
            Assert.Contains("X-MailFrom: de@localhost", Correos()(0))
            Assert.Contains("X-RcptTo: para@localhost", Correos()(0))
            Dim ini = File.ReadAllText(programa.Ini)
            For Each linea In {"Usuario=usuario@localhost", "Clave=secreta", "MailError=errores@localhost", "SMTP=127.0.0.2"}
                Assert.Contains(linea, ini)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ElMailDePruebaGuardaLosCamposYLlegaAlBuzonOAvisaDelError()
        Using programa As New Programa("TestMailFrom=de@localhost", "EnviarMailAdmin=False")
            programa.Iniciar()
            Pulsar("^Enviar mail de prueba")
            Assert.True(Esperar(Function() Ventanas("^SendMailX$").Length = 1))
            Pulsar("^OK$")
            Escribir("^To$", 40, "nuevo@localhost")
            Pulsar("^Enviar mail de prueba")
            Assert.True(Esperar(Function() Correos().Length = 1))
            Assert.Contains("Subject: Test Asunto", Correos()(0))
            Assert.Contains("X-RcptTo: nuevo@localhost", Correos()(0))
            Dim ini = File.ReadAllText(programa.Ini)
            Assert.Contains("TestMailTo=nuevo@localhost", ini)
            Assert.Contains("UsarOutLook=False", ini)
        End Using
    End Sub
End Class
