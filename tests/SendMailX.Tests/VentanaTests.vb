''' <summary>
''' Works the main window through xdotool under Mono: controls are found by their window name and
''' clicked at an offset, and text boxes are reached by clicking to the right of their label. The
''' tests check that a second start exits at once, that the test-mail button sends mail and saves
''' its fields to the INI, that option boxes persist across starts, and that closing the window
''' sends it to the tray.
''' </summary>
<Collection("Programa")>
Public Class VentanaTests

    <Fact>
    Public Sub ArrancaConLosValoresDelIniYUnaSegundaVezTerminaEnSeguida()
        Using programa As New Programa("Usuario=usuario@localhost", "Clave=secreta", "TestMailTo=para@localhost", "TestMailFrom=de@localhost", "MailError=errores@localhost", "EnviarMailAdmin=False")
            programa.Iniciar()
            ' A second start, given an argument, must exit within 10 s and leave only the first
            ' window open.
            Assert.True(programa.Iniciar("otra").WaitForExit(10000))
            Assert.Single(Ventanas("^Envio MAILS"))
            Pulsar("^Enviar mail de prueba")
            Assert.True(Esperar(Function() Correos().Length = 1))
            Assert.Contains("X-MailFrom: de@localhost", Correos()(0))
            Assert.Contains("X-RcptTo: para@localhost", Correos()(0))
        End Using
    End Sub

    <Fact>
    Public Sub ElMailDePruebaGuardaLosCamposYLlegaAlBuzonOAvisaDelError()
        Using programa As New Programa("TestMailFrom=de@localhost", "EnviarMailAdmin=False")
            programa.Iniciar()
            Pulsar("^Enviar mail de prueba")
            ' No TestMailTo is in this INI, so the first click only brings up a "SendMailX"
            ' message box, which OK closes before To is filled in.
            Assert.True(Esperar(Function() Ventanas("^SendMailX$").Length = 1))
            Pulsar("^OK$")
            ' The To box is reached by clicking 40 pixels to the right of its label.
            Escribir("^To$", 40, "nuevo@localhost")
            Pulsar("^Enviar mail de prueba")
            Assert.True(Esperar(Function() Correos().Length = 1))
            Assert.Contains("Subject: Test Asunto", Correos()(0))
            Assert.Contains("X-RcptTo: nuevo@localhost", Correos()(0))
            Dim ini As String = File.ReadAllText(programa.Ini)
            Assert.Contains("TestMailTo=nuevo@localhost", ini)
            ' Sending the test mail also writes the Outlook option to the INI.
            Assert.Contains("UsarOutLook=False", ini)
        End Using
    End Sub

    <Fact>
    Public Sub SalirDelUsuarioRellenaToFromYSmtp()
        Using programa As New Programa("SMTP=", "EnviarMailAdmin=False")
            programa.Iniciar()
            Escribir("^Nombre de usuario", 180, "yo@ejemplo.example")
            ' Leaving the user box with Tab fills the fields; the expected SMTP host is the user's
            ' domain with "mail." in front.
            Xdotool("key Tab")
            Pulsar("^Enviar mail de prueba")
            Dim lineas As String() = {"TestMailTo=yo@ejemplo.example", "TestMailFrom=yo@ejemplo.example", "SMTP=mail.ejemplo.example"}
            Assert.True(Esperar(Function() lineas.All(Function(linea) File.ReadAllText(programa.Ini).Contains(linea))))
        End Using
    End Sub

    <Fact>
    Public Sub LasOpcionesSeGuardanAlCambiarYSeRecuperanAlArrancar()
        Dim opciones As String() = {"^Detectar archivos", "^Detectar peticiones", "^Detectar SHELL", "^Enviar 1 mail", "^Usar Outlook"}
        Dim llaves As String() = {"DetectarFicheros=", "DetectarTabla=", "DetectarShell=", "EnviarMailAdmin=", "UsarOutlook="}
        Using programa As New Programa("TestMailFrom=de@localhost", "Provider=" & Provider)
            ' Each click flips one box. The second round expects the opposite of the first, which
            ' only holds if the new start loaded what the first round saved; for example,
            ' DetectarTabla starts False from Programa, becomes True, and is then flipped back to
            ' False.
            For Each valores As String() In {New String() {"False", "True", "False", "False", "True"}, New String() {"True", "False", "True", "True", "False"}}
                Dim proceso As Process = programa.Iniciar()
                For i As Integer = 0 To 4
                    Pulsar(opciones(i))
                    Assert.True(Esperar(Function() File.ReadAllText(programa.Ini).Contains(llaves(i) & valores(i))))
                Next
                ' Killing the process instead of closing it means the next start sees only what
                ' was already written to the INI.
                proceso.Kill()
                proceso.WaitForExit()
            Next
        End Using
    End Sub

    <Fact>
    Public Sub CerrarLaVentanaLaLlevaALaBandejaUnClicEnElIconoLaDevuelveYFinalizarTermina()
        Using programa As New Programa("EnviarMailAdmin=False")
            ' A window manager and a panel with a tray are needed for the window to have somewhere
            ' to go.
            programa.Ejecutar("openbox", "")
            programa.Ejecutar("trayer", "--edge bottom --align right --widthtype pixel --width 100 --height 24")
            Assert.True(Esperar(Function() Ventanas("^panel$").Length > 0))
            Dim proceso As Process = programa.Iniciar()
            ' Until the first polling round: a window sent to the tray before it may leave a tray
            ' icon that answers no click (seen under Mono with trayer).
            Assert.True(Esperar(Function() Ventanas("procesos: [1-9]").Length = 1))
            ' Until the window manager has taken the window: then alt+F4 sends it to the tray.
            Assert.True(Esperar(Function() Xdotool("search --onlyvisible --name ""^Envio MAILS"" windowactivate --sync key alt+F4 sleep 1 search --onlyvisible --name ""^Envio MAILS""") = ""))
            Assert.False(proceso.HasExited)
            Assert.True(Esperar(Function()
                                    ' The click lands 87 pixels into the 100-pixel panel and is
                                    ' repeated until the window is visible again.
                                    Pulsar("^panel$", 87)
                                    Return Xdotool("search --onlyvisible --name ""^Envio MAILS""") <> ""
                                End Function))
            Pulsar("^Finalizar$")
            ' Finalizar, unlike closing the window, ends the process.
            Assert.True(proceso.WaitForExit(10000))
        End Using
    End Sub
End Class
