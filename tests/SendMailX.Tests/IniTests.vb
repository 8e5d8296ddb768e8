''' <summary>
''' Checks the INI helpers on a new temporary file for each test, with keys matched without regard
''' to case, writes replacing only within [Parametros], and missing keys read as empty.
''' </summary>
Public Class IniTests

    Public Sub New()
        clsIni.Archivo = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".ini")
    End Sub

    <Fact>
    Public Sub UnaLlaveSeLeeYSeReemplazaSinMirarMayusculas()
        Assert.Equal("", clsIni.LeerIni("UsarOutlook"))
        clsIni.GrabaIni("UsarOutLook", "True")
        File.AppendAllText(clsIni.Archivo, "[Otra]" & vbLf & "UsarOutlook=No" & vbLf)
        clsIni.GrabaIni("usaroutlook", "False")
        Assert.Equal("False", clsIni.LeerIni("USAROUTLOOK"))
        ' The replaced line takes the spelling used in the last write, and the same key under
        ' [Otra] stays as it was.
        Assert.Equal("[Parametros]" & vbLf & "usaroutlook=False" & vbLf & "[Otra]" & vbLf & "UsarOutlook=No" & vbLf, File.ReadAllText(clsIni.Archivo))
        Assert.Equal("", clsIni.LeerIni("Falta"))
    End Sub
End Class
