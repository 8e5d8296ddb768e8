''' <summary>
''' Covers the two Office paths: with UsarOutLook set, a mailto becomes a message file in the copy's
''' Outlook folder and nothing goes by SMTP, and GridAExcel writes a grid as tab-separated text into
''' an Excel folder beside the test assembly.
''' </summary>
<Collection("Programa")>
Public Class OfficeTests

    <Fact>
    Public Sub ConUsarOutlookUnMailtoSeAbreEnOutlookYNoSaleNadaPorSmtp()
        Using programa As New Programa("UsarOutLook=True", "EnviarMailAdmin=False")
            programa.Dejar("tres", "From:de@localhost", "To:para@localhost", "Asunto:Hola", "CC:", "CCO:", "", "", "", "Mensaje:linea 1", "linea 2")
            programa.Iniciar()
            Assert.True(Esperar(Function() programa.Ficheros("Enviado").Length = 2))
            Dim mensaje As String = File.ReadAllText(Directory.GetFiles(Path.Combine(programa.Carpeta, "Outlook")).Single())
            ' The mailto's two body lines come out joined by <BR>, and "Sent: False" shows the
            ' message was left unsent.
            Assert.Equal("To: para@localhost" & vbLf & "Subject: Hola" & vbLf & "Attachments: tres.txt" & vbLf & "Sent: False" & vbLf & vbLf & "linea 1<BR>linea 2", mensaje)
            Assert.Empty(Correos())
        End Using
    End Sub

    <Fact>
    Public Sub GridAExcelDaLaCabeceraYLasFilas()
        Dim grid As New Windows.Forms.DataGridView With {.AllowUserToAddRows = False}
        grid.Columns.Add("Articulo", "Artículo")
        grid.Columns.Add("Cantidad", "Cantidad")
        grid.Rows.Add("A1", 5)
        grid.Rows.Add("B2", 7)
        Dim carpeta As String = Path.Combine(Path.GetDirectoryName(GetType(OfficeTests).Assembly.Location), "Excel")
        ' Clearing the folder first lets Single() find only the file this run writes.
        If Directory.Exists(carpeta) Then Directory.Delete(carpeta, True)
        Assert.True(clsUtiles.GridAExcel(grid))
        ' The header row uses the column names, so "Articulo" appears rather than the header text
        ' "Artículo".
        Assert.Equal("Articulo" & vbTab & "Cantidad" & vbLf & "A1" & vbTab & "5" & vbLf & "B2" & vbTab & "7" & vbLf, File.ReadAllText(Directory.GetFiles(carpeta).Single()))
    End Sub
End Class
