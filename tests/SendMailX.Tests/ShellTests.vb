''' <summary>
''' Drops .command files into ShellEntrada, each holding the program on its first line and its
''' arguments on the second, run in the copy's folder. The test checks that commands run one after
''' another, that processed files are renamed, and that a program that does not exist is logged as
''' an error.
''' </summary>
<Collection("Programa")>
Public Class ShellTests

    <Fact>
    Public Sub UnCommandEjecutaSuProgramaSinSolaparseYUnoQueNoExisteDaError()
        Using programa As New Programa("EnviarMailAdmin=False")
            Dim entrada As String = Path.Combine(programa.Carpeta, "ShellEntrada"), orden As String = Path.Combine(programa.Carpeta, "orden.txt")
            Directory.CreateDirectory(entrada)
            File.WriteAllText(Path.Combine(entrada, "a.command"), "/bin/sh" & vbCrLf & "-c ""sleep 2; echo a >> orden.txt""")
            programa.Iniciar()
            Assert.True(Esperar(Function() programa.Ficheros("ShellProcesados").Length = 1))
            ' A processed command file gets a numeric prefix and a .commit suffix.
            Assert.Matches("^\d+_a\.command\.commit$", programa.Ficheros("ShellProcesados")(0))
            File.WriteAllText(Path.Combine(entrada, "b.command"), "no-existe" & vbCrLf)
            File.WriteAllText(Path.Combine(entrada, "c.command"), "/bin/sh" & vbCrLf & "-c ""echo c >> orden.txt""")
            Assert.True(Esperar(Function() File.Exists(orden) AndAlso File.ReadAllLines(orden).Length = 2))
            ' Command a sleeps 2 s before writing, so "a" coming before "c" shows that c did not
            ' start while a was running, and that b's failure between them did not stop the queue.
            Assert.Equal({"a", "c"}, File.ReadAllLines(orden))
            Assert.Contains("SHELL COMMAND", programa.Log())
            ' The missing program is logged with empty columns and 1 at the end.
            Assert.True(Esperar(Function() programa.Log().Contains("no-existe" & vbTab & vbTab & vbTab & "1")))
        End Using
    End Sub
End Class
