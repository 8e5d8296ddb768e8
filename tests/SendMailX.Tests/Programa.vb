' Runs the built program as a user does: in a folder of its own, under the display that the test
' command gives, with an SMTP server on 127.0.0.2:25 that keeps each mail in a Maildir and the
' SQL Server stand-in on 127.0.0.1:14330 with the schema on a new database.
Public Class Servidores
    Implements IDisposable

    Private ReadOnly Smtp, SqlServer As Process

    Public Sub New()
        For Each d As String In {"tmp", "new", "cur"}
            Directory.CreateDirectory(Path.Combine(Maildir, d))
        Next
        Smtp = Process.Start("/usr/bin/python3", "-m aiosmtpd -n -l 127.0.0.2:25 -c aiosmtpd.handlers.Mailbox " & Maildir)
        SqlServer = Process.Start("mono", String.Format("{0}/SqlServer.exe 14330 {1}/SendMailX.db {2}/../../../SendMailX.sql", Path.GetDirectoryName(GetType(Programa).Assembly.Location), Raiz, Compilado))
        Esperar(Function() Escucha("127.0.0.2", 25) AndAlso Escucha("127.0.0.1", 14330))
    End Sub

    ' Whether a server answers on the address and port.
    Public Shared Function Escucha(ByVal direccion As String, ByVal puerto As Integer) As Boolean
        Try
            Using cliente As New Net.Sockets.TcpClient(direccion, puerto)
                Return True
            End Using
        Catch ex As Net.Sockets.SocketException
            Return False
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Smtp.Kill()
        SqlServer.Kill()
    End Sub
End Class

<CollectionDefinition("Programa")>
Public Class ProgramaCollection
    Implements ICollectionFixture(Of Servidores)
End Class

Public Module Escritorio
    Public ReadOnly Raiz As String = Path.Combine(Path.GetTempPath(), "SendMailX.Tests." & Process.GetCurrentProcess().Id)
    Public ReadOnly Maildir As String = Path.Combine(Raiz, "Maildir")
    Public ReadOnly Compilado As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(Programa).Assembly.Location), "../../../../../src/bin/Debug/net48"))

    Public Function Esperar(ByVal condicion As Func(Of Boolean), Optional ByVal segundos As Integer = 20) As Boolean
        Dim fin As Date = Now.AddSeconds(segundos)
        Do Until condicion() OrElse Now > fin
            Threading.Thread.Sleep(200)
        Loop
        Return condicion()
    End Function

    ' The raw text of each mail that reached the Maildir, headers (X-RcptTo among them) included.
    Public Function Correos() As String()
        Return Directory.GetFiles(Path.Combine(Maildir, "new")).Select(Function(f) File.ReadAllText(f)).ToArray()
    End Function

    Public Const Provider As String = "Data Source=127.0.0.1,14330;User ID=sa;Password=sa"

    ' Runs new SQL on the stand-in, the values as parameters @p0, @p1...
    Public Function Sql(ByVal consulta As String, ParamArray valores() As Object) As Object
        Using conexion As New SqlClient.SqlConnection(Provider), comando As New SqlClient.SqlCommand(consulta, conexion)
            For i As Integer = 0 To valores.Length - 1
                comando.Parameters.AddWithValue("@p" & i, If(valores(i), DBNull.Value))
            Next
            conexion.Open()
            Return comando.ExecuteScalar()
        End Using
    End Function

    Public Function Xdotool(ByVal argumentos As String) As String
        Dim p As Process = Process.Start(New ProcessStartInfo("xdotool", argumentos) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim salida As String = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return salida
    End Function

    ' The windows whose name (a control's text under Mono) fits the pattern.
    Public Function Ventanas(ByVal nombre As String) As String()
        Return Xdotool("search --name """ & nombre & """").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Public Sub Pulsar(ByVal nombre As String, Optional ByVal x As Integer = 5)
        Xdotool("mousemove --window " & Ventanas(nombre)(0) & " " & x & " 5 click 1")
    End Sub

    ' Types into the text box that stands x pixels right of the label: TextBoxes have no window name.
    Public Sub Escribir(ByVal etiqueta As String, ByVal x As Integer, ByVal texto As String)
        Pulsar(etiqueta, x)
        Xdotool("key ctrl+a BackSpace type " & texto)
    End Sub
End Module

' A copy of the built program with an INI of its own; Dispose ends what it started.
Public Class Programa
    Implements IDisposable

    Public ReadOnly Carpeta As String = Path.Combine(Raiz, Guid.NewGuid().ToString("N"))
    Private ReadOnly Procesos As New List(Of Process)

    Public Sub New(ParamArray lineas() As String)
        Directory.CreateDirectory(Path.Combine(Carpeta, "inis"))
        For Each f As String In Directory.GetFiles(Compilado)
            File.Copy(f, Path.Combine(Carpeta, Path.GetFileName(f)))
        Next
        File.Copy(Path.Combine(Path.GetDirectoryName(GetType(Programa).Assembly.Location), "Office.dll"), Path.Combine(Carpeta, "Office.dll"), True)
        File.WriteAllLines(Ini, New String() {"[Parametros]"}.Concat(lineas).Concat({"SMTP=127.0.0.2", "DetectarTabla=False", "Timer=1"}))
        For Each f As String In Directory.GetFiles(Path.Combine(Maildir, "new"))
            File.Delete(f)
        Next
    End Sub

    Public ReadOnly Property Ini As String
        Get
            Return Path.Combine(Carpeta, "inis", "SendMailX.ini")
        End Get
    End Property

    ' The names of the files in one of the program's folders.
    Public Function Ficheros(ByVal subcarpeta As String) As String()
        Dim ruta As String = Path.Combine(Carpeta, subcarpeta)
        Return If(Directory.Exists(ruta), Directory.GetFiles(ruta).Select(Function(f) Path.GetFileName(f)).ToArray(), {})
    End Function

    Public Function Log() As String
        Return File.ReadAllText(Path.Combine(Carpeta, "Logs", Format(Now, "yyyyMMdd") & ".log"))
    End Function

    ' Drops X.mailto (key:value lines after the attachment and final folder lines, ending in CR LF
    ' as on Windows) with its attachment X.txt in Envios\.
    Public Sub Dejar(ByVal nombre As String, ParamArray lineas() As String)
        Dim envios As String = Path.Combine(Carpeta, "Envios")
        Directory.CreateDirectory(envios)
        File.WriteAllText(Path.Combine(envios, nombre & ".txt"), "adjunto " & nombre)
        File.WriteAllText(Path.Combine(envios, nombre & ".mailto"), String.Join(vbCrLf, New String() {"Fichero:" & nombre & ".txt", "CarpetaFinal:"}.Concat(lineas)))
    End Sub

    ' Starts SendMailX.exe and waits for its window, or for its end when it opens none.
    Public Function Iniciar(Optional ByVal argumentos As String = "") As Process
        Dim p As Process = Ejecutar("mono", "SendMailX.exe " & argumentos)
        Esperar(Function() p.HasExited OrElse Ventanas("^Envio MAILS").Length > 0)
        Return p
    End Function

    ' Starts a program in the folder, to be ended with the test.
    Public Function Ejecutar(ByVal archivo As String, ByVal argumentos As String) As Process
        Dim inicio As New ProcessStartInfo(archivo, argumentos) With {.WorkingDirectory = Carpeta, .UseShellExecute = False}
        inicio.EnvironmentVariables("MONO_IOMAP") = "all"
        Procesos.Add(Process.Start(inicio))
        Return Procesos.Last
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p As Process In Procesos.Where(Function(x) Not x.HasExited)
            p.Kill()
            p.WaitForExit()
        Next
    End Sub
End Class
