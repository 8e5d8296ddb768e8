''' <summary>
''' Runs the program against the test database and checks the mails it sends and the rows it
''' updates. The constructor empties the five tables these tests fill, and each test then inserts
''' its own rows through Sql. Each test starts Programa with settings given as Name=Value strings,
''' waits with Esperar for the mails that Correos returns, then checks those mails and the rows the
''' program marked. Pedir writes one mail request, and Cuerpo pulls the HTML body out of a captured
''' mail. The Collection attribute keeps xUnit from running these tests in parallel with other tests
''' of the Programa collection, since they use the same tables.
''' </summary>
<Collection("Programa")>
Public Class BaseDeDatosTests

    ''' <summary>
    ''' Provider is the last entry, so Take(5) in the restart test keeps every other setting and
    ''' lets that test put in its own Provider.
    ''' </summary>
    Private Shared ReadOnly Servicio As String() = {"TestMailFrom=de@localhost", "EnviarMailAdmin=False", "DetectarFicheros=False", "DetectarShell=False", "DetectarTabla=True", "Provider=" & Provider}

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with these five tables
    ''' empty; any other table keeps what earlier tests left.
    ''' </summary>
    Public Sub New()
        For Each tabla As String In {"Albaran_EnvioMail", "Albaran_Venta", "Albaran_Venta_Lineas", "Pedido_Venta_Lineas", "MailPromocion"}
            Sql("DELETE FROM " & tabla)
        Next
    End Sub

    ''' <summary>
    ''' The request date is fixed at 9 March 2026 10:30, which the first test expects to see in the
    ''' mail text; EnviarMail and EnVentas are always 1.
    ''' </summary>
    Private Shared Sub Pedir(ByVal registro As Integer, ByVal documento As Integer, ByVal mailto As String)
        Sql("INSERT INTO Albaran_EnvioMail (IDRegistro, Documento, Mailto, F_Solicitud, EnviarMail, EnVentas) VALUES (@p0, @p1, @p2, @p3, 1, 1)", registro, documento, mailto, New Date(2026, 3, 9, 10, 30, 0))
    End Sub

    ' The mail's HTML body, decoded from its transfer encoding, with its lines ending in vbLf.
    Private Shared Function Cuerpo(ByVal correo As String) As String
        ' Headers end at the first blank line; the limit of 2 keeps any later blank lines inside
        ' the body.
        Dim partes As String() = correo.Split({vbLf & vbLf}, 2, StringSplitOptions.None)
        ' The whole body is decoded as UTF-8 when the base64 header appears anywhere in the mail.
        If correo.Contains("Content-Transfer-Encoding: base64") Then partes(1) = Text.Encoding.UTF8.GetString(Convert.FromBase64String(partes(1)))
        Return partes(1).Replace(vbCr, "")
    End Function

    <Fact>
    Public Sub UnaPeticionDaUnMailHtmlConCopiaOcultaYQuedaMarcada()
        Pedir(1, 501, "cliente@localhost")
        ' Delivery note 501 was generated from order 77, so the mail can also list that order's
        ' lines, here B2 with 10 ordered and 4 served.
        Sql("INSERT INTO Albaran_Venta (Albaran_Venta, DocGenerador) VALUES (@p0, @p1)", 501, 77)
        Sql("INSERT INTO Albaran_Venta_Lineas (Albaran_Venta, Articulo, Descripcion, Cantidad) VALUES (@p0, @p1, @p2, @p3)", 501, "A1", "Tornillo", 5)
        Sql("INSERT INTO Pedido_Venta_Lineas (Pedido_Venta, Articulo, Descripcion, Cantidad, CantidadServida) VALUES (@p0, @p1, @p2, @p3, @p4)", 77, "B2", "Tuerca", 10, 4)
        ' One promotion runs today and one ended yesterday; only the first may appear in the mail.
        Sql("INSERT INTO MailPromocion (IDLinea, MailPromocion, F_Desde, F_Fin) VALUES (@p0, @p1, @p2, @p3)", 1, "Promo de hoy", Now.Date, Now.Date)
        Sql("INSERT INTO MailPromocion (IDLinea, MailPromocion, F_Desde, F_Fin) VALUES (@p0, @p1, @p2, @p3)", 2, "Promo pasada", Now.Date.AddDays(-9), Now.Date.AddDays(-1))
        Using programa As New Programa(Servicio.Concat({"MailEnvioMercanciaOK=almacen@localhost"}).ToArray())
            programa.Iniciar()
            ' The $ anchors the pattern at the end of the window title, so "procesos: 3" must end
            ' it.
            Assert.True(Esperar(Function() Ventanas("procesos: 3$").Length = 1))
            Dim correo As String = Assert.Single(Correos())
            ' The customer's address comes first, then the one from MailEnvioMercanciaOK.
            Assert.Contains("X-RcptTo: cliente@localhost, almacen@localhost", correo)
            Dim html As String = Cuerpo(correo)
            ' CStr formats the date in the current culture, so the expected text changes with the
            ' machine's culture as CStr does.
            Assert.Contains("El día " & CStr(New Date(2026, 3, 9)) & " hemos realizado el envío de su pedido correspondiente al ALBARAN 501", html)
            Assert.Contains("<TD>Tornillo</TD>", html)
            Assert.Contains("<TD>Tuerca</TD>", html)
            Assert.Contains("Promo de hoy", html)
            Assert.DoesNotContain("Promo pasada", html)
            ' Once the mail is sent, MailEnviado must hold a date.
            Assert.True(IsDate(Sql("SELECT MailEnviado FROM Albaran_EnvioMail WHERE IDRegistro = @p0", 1)))
        End Using
    End Sub

    <Fact>
    Public Sub SinMailtoSinPedidoSinPromocionYConEnvioFallido()
        ' Request 1 has an empty Mailto and, after the UPDATE, no request date; request 2 has an
        ' address with a space in it. Neither has an Albaran_Venta row, so neither has an order or
        ' a promotion.
        Pedir(1, 601, "")
        Sql("UPDATE Albaran_EnvioMail SET F_Solicitud = NULL WHERE IDRegistro = 1")
        Pedir(2, 602, "mal direccion")
        Sql("INSERT INTO Albaran_Venta_Lineas (Albaran_Venta, Articulo, Descripcion, Cantidad) VALUES (@p0, @p1, @p2, @p3)", 601, "A1", "Tornillo", 5)
        Using programa As New Programa(Servicio.Concat({"MailEnvioMercanciaError=errores@localhost", "MailError=avisos@localhost"}).ToArray())
            programa.Iniciar()
            ' Two mails are expected: the missing-address notice to MailEnvioMercanciaError and
            ' the failed-send warning to MailError.
            Assert.True(Esperar(Function() Correos().Length = 2))
            Dim sinMailto As String = Correos().Single(Function(c) c.Contains("X-RcptTo: errores@localhost"))
            Assert.Contains("Subject: Falta MAIL para notificar esta salida", sinMailto)
            ' EndsWith checks that the table closes the body straight after its only line,
            ' Tornillo with quantity 5.
            Assert.EndsWith("<TD>Tornillo</TD>" & vbLf & "<TD>5</TD>" & vbLf & "</TR>" & vbLf & "</TABLE>" & vbLf & "</body></html>", Cuerpo(sinMailto))
            ' A request with no address still counts as handled once its notice is out.
            Assert.True(IsDate(Sql("SELECT MailEnviado FROM Albaran_EnvioMail WHERE IDRegistro = 1")))
            Dim aviso As String = Correos().Single(Function(c) c.Contains("X-RcptTo: avisos@localhost"))
            Assert.Contains("Subject: Error en servidor envio mails a:mal direccion", aviso)
            ' The value read is EnviarMail, and only when MailError is set and MailEnviado is
            ' still empty; the test needs it to be 0.
            Assert.Equal(0, Sql("SELECT EnviarMail FROM Albaran_EnvioMail WHERE IDRegistro = 2 AND MailError IS NOT NULL AND MailEnviado IS NULL"))
        End Using
    End Sub

    <Fact>
    Public Sub TrasReiniciarseElServidorSqlLasPeticionesSiguenSaliendo()
        ' TdsServer reads its third argument, the schema script, only when the database file does
        ' not exist, so these two arguments rely on SendMailX.db already being there.
        Dim servidor As String = Path.GetDirectoryName(GetType(Programa).Assembly.Location) & "/SqlServer.exe 14331 " & Raiz & "/SendMailX.db"
        ' Replacing the port makes the program connect to this second server instead of the usual
        ' one.
        Using programa As New Programa(Servicio.Take(5).Concat({"Provider=" & Provider.Replace("14330", "14331")}).ToArray())
            Dim sqlServer As Process = programa.Ejecutar("mono", servidor)
            Assert.True(Esperar(Function() Servidores.Escucha("127.0.0.1", 14331)))
            programa.Iniciar()
            ' The program is already running with its connection to this server when the server is
            ' killed and started again.
            sqlServer.Kill()
            sqlServer.WaitForExit()
            programa.Ejecutar("mono", servidor)
            Assert.True(Esperar(Function() Servidores.Escucha("127.0.0.1", 14331)))
            ' The request is inserted only after the restart, so the mail can come only from a
            ' program that reconnected.
            Pedir(1, 801, "cliente@localhost")
            Assert.True(Esperar(Function() Correos().Length = 1))
        End Using
    End Sub

    <Fact>
    Public Sub ElInformeSqlDeLaLineaDeComandosLlegaComoTablaHtml()
        Sql("INSERT INTO Albaran_Venta_Lineas (Albaran_Venta, Articulo, Descripcion, Cantidad) VALUES (@p0, @p1, @p2, @p3)", 701, "C3", "Arandela", 8)
        Sql("INSERT INTO Albaran_Venta_Lineas (Albaran_Venta, Articulo, Descripcion, Cantidad) VALUES (@p0, @p1, @p2, @p3)", 702, "M6 & M8", "Tuerca", 2)
        Using programa As New Programa("TestMailFrom=de@localhost", "TestMailTo=jefe@localhost", "Provider=" & Provider)
            ' With a SQL command line the program sends one report and exits, which must happen
            ' within 20 seconds and with exit code 0.
            Dim proceso As Process = programa.Iniciar("SQL ""SELECT Articulo, Cantidad FROM Albaran_Venta_Lineas""")
            Assert.True(proceso.WaitForExit(20000))
            Assert.Equal(0, proceso.ExitCode)
            Dim correo As String = Assert.Single(Correos())
            Assert.Contains("Subject: INFORME", correo)
            Assert.Contains("X-RcptTo: jefe@localhost", correo)
            ' Column names become TH cells in the header row, and each value becomes a TD cell in
            ' the rows that follow.
            Assert.Contains("<TH>Articulo</TH>" & vbLf & "<TH>Cantidad</TH>" & vbLf & "</TR>" & vbLf & "<TR>" & vbLf & "<TD>C3</TD>" & vbLf & "<TD>8</TD>", Cuerpo(correo))
            ' The & in the article must come out HTML-escaped.
            Assert.Contains("<TD>M6 &amp; M8</TD>", Cuerpo(correo))
        End Using
    End Sub
End Class
