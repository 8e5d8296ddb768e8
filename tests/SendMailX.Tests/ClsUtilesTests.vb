Imports System.Windows.Forms

Public Class ClsUtilesTests

    <Fact>
    Public Sub ToBooleanLeeLaPrimeraLetraYDaElDefectoSiVacio()
        ' Only the first letter counts, so "si" reads as True.
        Assert.True(clsUtiles.ToBoolean("si"))
        ' A value that is given wins over the default: "No" is False even with True as the
        ' default.
        Assert.False(clsUtiles.ToBoolean("No", True))
        ' An empty string gives the default.
        Assert.True(clsUtiles.ToBoolean("", True))
    End Sub

    <Fact>
    Public Sub GetWhereTomaElWhereHastaElOrderBy()
        ' The clause runs from WHERE up to, but not including, ORDER BY; with no WHERE the result
        ' is an empty string.
        Assert.Equal("WHERE a=1", clsUtiles.GetWhere("SELECT * FROM t WHERE a=1 ORDER BY b"))
        Assert.Equal("WHERE a=1", clsUtiles.GetWhere("SELECT * FROM t WHERE a=1"))
        Assert.Equal("", clsUtiles.GetWhere("SELECT * FROM t ORDER BY b"))
    End Sub

    <Fact>
    Public Sub NTS_CrearDirectorioCreaLaCarpetaQueFalta()
        ' Both the random folder and "sub" are new, so the call has to create the parent as well.
        Dim carpeta As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "sub")
        clsUtiles.NTS_CrearDirectorio(carpeta)
        Assert.True(Directory.Exists(carpeta))
    End Sub

    <Fact>
    Public Sub UnClicEnLaCabeceraOrdenaLaListaYOtroLaInvierte()
        ' The form reads this fresh file, which holds only DetectarTabla=False.
        clsIni.Archivo = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".ini")
        File.WriteAllLines(clsIni.Archivo, {"[Parametros]", "DetectarTabla=False"})
        Using ventana As New frmSenderMail
            ' ListView1 is not public, so it is reached by reflection.
            Dim lista As ListView = CType(GetType(frmSenderMail).GetProperty("ListView1", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(ventana), ListView)
            For Each destino As String In {"b", "c", "a"}
                lista.Items.Add(New ListViewItem({"", "", destino}))
            Next
            ' Calling the protected OnColumnClick raises ColumnClick as a user's click would, here
            ' on column 2, the sub-item holding each destination.
            Dim clic As Action = Sub() GetType(ListView).GetMethod("OnColumnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lista, {New ColumnClickEventArgs(2)})
            clic()
            Assert.Equal({"a", "b", "c"}, lista.Items.Cast(Of ListViewItem).Select(Function(f) f.SubItems(2).Text))
            ' A second click on the same column reverses the order.
            clic()
            Assert.Equal({"c", "b", "a"}, lista.Items.Cast(Of ListViewItem).Select(Function(f) f.SubItems(2).Text))
        End Using
        ' The form showed itself (frmSenderMail_Resize sets Visible): let Mono destroy its window,
        ' which the window tests would otherwise find before the program's.
        Application.DoEvents()
    End Sub
End Class
