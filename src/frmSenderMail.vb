Option Compare Text

Imports System.IO

Public Class frmSenderMail

    Private Raiz As String

    Private Enviando As String
    Private Enviado As String
    Private Fallidos As String
    Private ShellEntrada As String
    Private ShellProcesados As String
    Private FilePath As String
    Private FileLog As String

    Private Cuantos As Long

    Private Sub cmdTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdTest.Click
        clsIni.GrabaIni("Usuario", txtUsuario.Text)
        clsIni.GrabaIni("SMTP", txtSMTP.Text)
        clsIni.GrabaIni("Clave", txtClave.Text)
        clsIni.GrabaIni("TestMailTo", txtTo.Text)
        clsIni.GrabaIni("TestMailFrom", txtFrom.Text)
        clsIni.GrabaIni("MailError", txtMailError.Text)
        clsIni.GrabaIni("UsarOutLook", CheckUsarOutlook.Checked)
        clsIni.GrabaIni("EnviarMailAdmin", CheckMailAdmin.Checked)
        Try
            MsgBox(EnviarMaiSM.clsSendMail.SendMail(txtFrom.Text, txtTo.Text, "Test Asunto", "Test Mensaje", txtUsuario.Text, txtClave.Text, txtSMTP.Text, "", "", "", CheckUsarOutlook.Checked))
        Catch ex As Exception
            MsgBox("Error en Test de envio. Causa:" & ex.Message)
        End Try
    End Sub

    Private Sub cmdComenzar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdComenzar.Click
        Timer1.Interval = 1
        Comenzar()
    End Sub


    Private Sub Comenzar()
        If Not UBound(Environment.GetCommandLineArgs) <= 1 Then
            EnvironmentGetCommandLineArgs.Text = Environment.GetCommandLineArgs(1)
            If EnvironmentGetCommandLineArgs.Text = "SQL" Then
                Dim Informe As String
                Informe = modDatos.GenerarHtml(Environment.GetCommandLineArgs(2))
                EnviarMaiSM.clsSendMail.SendMail(txtFrom.Text, txtTo.Text, "INFORME", Informe, txtUsuario.Text, txtClave.Text, txtSMTP.Text, "", "", "", CheckUsarOutlook.Checked)
                IconosOff()
                End
            End If
        End If

        If CheckTabla.Checked Then
            ToolTip1.SetToolTip(lblMensaje, modDatos.GetConexion.ConnectionString)
        End If

        CargarCabeceraLW()

        Timer1.Enabled = True

    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        If Not DetenidoPorError Then
            If CheckMailAdmin.Checked Then
                If Not UltimoMailAAdmin = Now.Date Then
                    Dim MailDiario As String
                    Dim EmprName As String
                    MailDiario = GetMailDiario()
                    EmprName = GetEmpresaName()
                    If Not MailDiario = "" Then
                        EnviarMailPorServidorSqlServer(MailDiario, "SERVIDOR MAIL OK en:" & EmprName, "OK " & EmprName, 0, "", "", "")
                    End If
                    UltimoMailAAdmin = Now.Date
                End If
            End If
            Busquedas = Busquedas + 1
            If Busquedas > 2000000 Then
                Busquedas = 1
            End If
            lblBusquedas.Text = "Nº procesos: " & Busquedas
            lblBusquedas.Refresh()

            cmdComenzar.Enabled = False
            cmdComenzar.BackColor = Color.Red
            cmdComenzar.Refresh()
            Timer1.Enabled = False
            cmdDetener.Enabled = True
            PictureBox1.Visible = True
            PictureBox1.Refresh()

            If CheckFiles.Checked Then
                PictureBox1.Top = CheckFiles.Top
                DetectarFicheros()
                Threading.Thread.Sleep(100)
            End If
            If CheckTabla.Checked Then
                PictureBox1.Top = CheckTabla.Top
                BuscarEnBD()
                Threading.Thread.Sleep(100)
            End If

            If CheckShell.Checked And Not CheckEjecutando.Checked Then
                PictureBox1.Top = CheckShell.Top
                BuscarShells()
                Threading.Thread.Sleep(100)
            End If

            cmdComenzar.BackColor = Me.BackColor

            Dim Lee As Long

            Lee = Val(clsIni.LeerIni("Timer"))
            If Lee = 0 Then Lee = 3

            Lee = Lee * 1000
            If Lee > 10000 Then Lee = 10000
            Timer1.Interval = Lee
            Timer1.Enabled = True

        End If
    End Sub

    Private Sub BuscarShells()
        Try
            If BuscarShellYMover() Then
                ColorOriginal = Me.BackColor
                Me.BackColor = Color.Cyan
                Me.Refresh()
                ProcesarCarpetaShell()
                Me.BackColor = ColorOriginal
            End If
        Catch ex As Exception
            MiMsg(ex.Message)
        End Try
    End Sub

    Private Sub DetectarFicheros()
        Try
            BuscarCorreosFallidosYMover()
            If BuscarCorreoYMover() Then
                ColorOriginal = Me.BackColor
                Me.BackColor = Color.Cyan
                Me.Refresh()
                ProcesarCarpetaEnviando()
                Me.BackColor = ColorOriginal

            End If
        Catch ex As Exception
            MiMsg(ex.Message)
        End Try
    End Sub

    Private Sub ProcesarCarpetaShell()
        Dim Fichero As String

        Dim Comando, Argumentos As String
        Comando = ""
        Argumentos = ""
        Try
            Fichero = Dir(ShellEntrada & "*.commit", vbArchive)
            If Fichero <> "" Then
                Dim MyStreamReader As StreamReader
                MyStreamReader = FileIO.FileSystem.OpenTextFileReader(ShellEntrada & Fichero)
                Comando = MyStreamReader.ReadLine
                Argumentos = MyStreamReader.ReadLine
                MyStreamReader.Close()
                FileIO.FileSystem.MoveFile(ShellEntrada & Fichero, ShellProcesados & Environment.TickCount & "_" & Fichero)
                lblMensaje.Text = "SHELL:" & Comando
                AddEnviado("SHELL COMMAND", ShellEntrada & Fichero, Comando, Argumentos, "RUN")
                MiShell(Comando, Argumentos)
            End If
        Catch ex As Exception
            CheckEjecutando.Checked = False
            MiMsg(ex.Message, Comando, Argumentos)
        End Try

    End Sub

    Private Sub MiShell(ByVal Comando As String, ByVal Argumentos As String)
        CheckEjecutando.Checked = True
        If Not p Is Nothing Then p.Dispose()
        p = New Process()
        AddHandler p.Exited, AddressOf p_Exited
        p.EnableRaisingEvents = True
        p.SynchronizingObject = Me
        p.StartInfo.FileName = Comando
        p.StartInfo.Arguments = Argumentos
        p.Start()
    End Sub

    Private WithEvents p As System.Diagnostics.Process

    Private Sub p_Exited(ByVal sender As System.Object, _
        ByVal e As System.EventArgs)

        CheckEjecutando.Checked = False
    End Sub

    Private Function ProcesarCarpetaEnviando() As Boolean
        Dim Fichero As String
        Try
            Fichero = Dir(Enviando & "*.mailto", vbArchive)
            If Fichero <> "" Then

                Dim strFichero, ToFichero, FromFichero, CarpetaDestino As String
                Dim From, To1, CC, CCO, Asunto, CarpetaFinal, Attach1 As String

                Dim MyStreamReader As StreamReader

                MyStreamReader = FileIO.FileSystem.OpenTextFileReader(Enviando & Fichero)
                strFichero = GetTrozoOk(MyStreamReader.ReadLine())
                CarpetaFinal = GetTrozoOk(MyStreamReader.ReadLine())
                From = GetTrozoOk(MyStreamReader.ReadLine())
                To1 = GetTrozoOk(MyStreamReader.ReadLine())
                Asunto = GetTrozoOk(MyStreamReader.ReadLine())
                CC = GetTrozoOk(MyStreamReader.ReadLine())
                CCO = GetTrozoOk(MyStreamReader.ReadLine())
                ToFichero = GetTrozoOk(MyStreamReader.ReadLine())
                FromFichero = GetTrozoOk(MyStreamReader.ReadLine())
                Attach1 = GetTrozoOk(MyStreamReader.ReadLine())
                Dim Mensaje As String
                Mensaje = GetTrozoOk(MyStreamReader.ReadToEnd)
                MyStreamReader.Close()

                If CarpetaFinal = "" Then
                    CarpetaDestino = Enviado
                Else
                    CarpetaDestino = CarpetaFinal
                End If

                If Not FileIO.FileSystem.DirectoryExists(CarpetaDestino) Then
                    FileIO.FileSystem.CreateDirectory(CarpetaDestino)
                End If

                Dim Exito As Boolean
                Exito = False

                Exito = EnviarMaiSM.clsSendMail.SendMail(From, To1, Asunto, Mensaje, txtUsuario.Text, txtClave.Text, txtSMTP.Text, Enviando & strFichero, CC, CCO, CheckUsarOutlook.Checked)

                If Exito Then
                    Dim LaGuid As String
                    LaGuid = System.Guid.NewGuid.ToString()

                    FileIO.FileSystem.MoveFile(Enviando & Fichero, CarpetaDestino & LaGuid & "." & Fichero)
                    FileIO.FileSystem.MoveFile(Enviando & strFichero, CarpetaDestino & LaGuid & "." & strFichero)

                    AddEnviado(CarpetaDestino, strFichero, "File", To1, "0")
                    ProcesarCarpetaEnviando = True
                Else
                    MiMsg("Fallo en el envio de los archivos de la carpeta " & Enviando)
                    ProcesarCarpetaEnviando = False
                End If
            Else
                ProcesarCarpetaEnviando = False
            End If
          Catch ex As Exception
            MiMsg(ex.Message)
            ProcesarCarpetaEnviando = False
          End Try

    End Function

    Private Sub AddEnviado(ByVal C1 As String, ByVal C2 As String, ByVal C3 As String, ByVal Destino As String, ByVal State As String)
        Dim WriteStr As String = ""
        Try

            WriteStr = C1 & vbTab & C2 & vbTab & C3 & vbTab & Destino & vbTab & State

            AddingMSG = True
            Cuantos = Cuantos + 1
            Dim NewF As ListViewItem
            NewF = ListView1.Items.Add(Now)
            NewF.SubItems.Add(Cuantos)
            NewF.SubItems.Add(C1)
            NewF.SubItems.Add(C2)
            NewF.SubItems.Add(C3)
            NewF.SubItems.Add(Destino)
            NewF.SubItems.Add(State)
            NewF.EnsureVisible()

            If Cuantos > MaxReginLW Then
                If Not ListView1.Items.Item(ErrInLw).SubItems(6).Text = "1" Then
                    ' Este se borra
                    ListView1.Items.Remove(ListView1.Items.Item(ErrInLw))
                Else
                    ErrInLw = ErrInLw + 1
                End If
            End If
            Dim Aviso As String = "Mensaje enviado"
            If State = "1" Then Aviso = "Error"
            NotifyIcon1.Text = Aviso
            NotifyIcon1.Visible = True
            NotifyIcon1.ShowBalloonTip(8000, Aviso, C1, ToolTipIcon.Info)

            If Dir(FilePath, FileAttribute.Directory) = "" Then
                MkDir(FilePath)
            End If
            FileLog = FilePath & "\" & Format(DateTime.Now, "yyyyMMdd") & ".log"
            My.Computer.FileSystem.WriteAllText(FileLog, Now & ":" & WriteStr & vbNewLine, True)

        Catch ex As Exception
            MsgBox(ex.Message & vbNewLine & "Error al añadir MENSAJE de error." & vbNewLine & WriteStr)
        End Try
        AddingMSG = False

    End Sub

    Private Function GetTrozoOk(ByVal Trozo As String) As String
        Dim I As Long
        I = InStr(Trozo, ":")
        If I = 0 Then
            GetTrozoOk = Trozo
        Else
            GetTrozoOk = Trozo.Substring(I)
        End If
        Return GetTrozoOk
    End Function

    Private Sub ListView1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListView1.SelectedIndexChanged

    End Sub

    Private Sub ListView1_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles ListView1.ColumnClick
        ListView1.ListViewItemSorter = New ListViewItemComparer(e.Column)
    End Sub

    Private Sub CargarCabeceraLW()
        Cuantos = 0
        ErrInLw = 0
        lblMensaje.Text = "Inicio proceso: " & Now()
        With Me.ListView1
            .View = View.Details
            .Scrollable = True
            .Columns.Clear()
            .Items.Clear()
            .FullRowSelect = True
            .Columns.Add("Hora", 115)
            .Columns.Add("Nº", 40)
            .Columns.Add("Destino", 300)
            .Columns.Add("Archivo", 200)
            .Columns.Add("Origen", 100)
            .Columns.Add("Destino", 100)
            .Columns.Add("State", 100)
        End With
    End Sub

    Private Sub MiMsg(ByVal Texto As String, Optional ByVal File1 As String = "", Optional ByVal File2 As String = "")
        HacerVisible()
        AddEnviado("Error: " & Texto, File1, File2, "", "1")
    End Sub

    Private Sub frmSenderMail_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        If e.CloseReason = CloseReason.UserClosing Then
            Me.WindowState = FormWindowState.Minimized
            e.Cancel = True
        Else
            NotifyIcon1.Visible = False
            STIcono.Visible = False
            ShowInTaskbar = False
        End If


    End Sub

    Private Sub frmSenderMail_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize

        If WindowState = FormWindowState.Minimized Then
            ShowInTaskbar = True
            STIcono.Visible = True
            Me.Visible = False
        Else
            Me.Visible = True
        End If
    End Sub

    Private Sub STIcono_MouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles STIcono.MouseClick
        HacerVisible()
    End Sub

    Private Sub HacerVisible()
        Me.Visible = True
        Me.WindowState = FormWindowState.Normal
    End Sub

    Private Sub CheckFiles_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckFiles.CheckedChanged
        clsIni.GrabaIni("DetectarFicheros", CheckFiles.Checked)
    End Sub

    Private Sub CheckTabla_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckTabla.CheckedChanged
        clsIni.GrabaIni("DetectarTabla", CheckTabla.Checked)
    End Sub

    Private Sub frmSenderMail_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        NotifyIcon1.Visible = False
        MaxReginLW = Val(clsIni.LeerIni("MaxReginLW"))
        If MaxReginLW <= 0 Then
            MaxReginLW = 300
        End If
        lblMensaje.Text = RutaBase
    End Sub

    Private Function GetMailDiario() As String

        Dim LeeMail As String
        LeeMail = clsIni.LeerIni("MailDiario")
        If LeeMail = "" Then
            LeeMail = "admin@servidor.example"
        End If
        Return LeeMail
    End Function

    Private Function GetEmpresaName() As String

        Dim Empresa As String
        Empresa = clsIni.LeerIni("Empresa")

        Return Empresa
    End Function

    Private Sub CheckShell_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckShell.CheckedChanged
        clsIni.GrabaIni("DetectarShell", CheckShell.Checked)
    End Sub

    Private Sub IconosOff()
        STIcono.Visible = False
        NotifyIcon1.Visible = False
    End Sub

    Private Sub cmdFin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdFin.Click
        IconosOff()
        End
    End Sub

    Private Sub CheckMailAdmin_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckMailAdmin.CheckedChanged
        clsIni.GrabaIni("EnviarMailAdmin", CheckMailAdmin.Checked)
    End Sub

    Private Sub CheckUsarOutlook_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckUsarOutlook.CheckedChanged
        clsIni.GrabaIni("UsarOutlook", CheckUsarOutlook.Checked)
    End Sub

    Private Sub NotifyIcon1_BalloonTipClicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles NotifyIcon1.BalloonTipClicked
        NotifyIcon1.Visible = False
    End Sub

    Private MaxReginLW As Long
    Private AddingMSG As Boolean

#Region "Busquedas BBDD"

    Private Function BuscarShellYMover() As Boolean
        If Not FileIO.FileSystem.DirectoryExists(ShellEntrada) Then
            FileIO.FileSystem.CreateDirectory(ShellEntrada)
        End If
        Dim Fichero As String
        Fichero = Dir(ShellEntrada & "*.command", vbArchive)
        If Fichero <> "" Then
            FileIO.FileSystem.RenameFile(ShellEntrada & Fichero, Fichero & ".commit")
            Return True
        End If
        Return False
    End Function

    Private Sub BuscarCorreosFallidosYMover()
        If Not FileIO.FileSystem.DirectoryExists(Enviando) Then
            FileIO.FileSystem.CreateDirectory(Enviando)
        End If
        If Not FileIO.FileSystem.DirectoryExists(Fallidos) Then
            FileIO.FileSystem.CreateDirectory(Fallidos)
        End If
        Dim Fichero As String
        Do
            Fichero = Dir(Enviando & "*.*", vbArchive)
            If Fichero = "" Then
                Exit Do
            Else
                FileIO.FileSystem.MoveFile(Enviando & Fichero, Fallidos & Fichero, True)
            End If
        Loop Until Fichero = ""
    End Sub

    Private Function BuscarCorreoYMover() As Boolean
        Dim Fichero As String
        If Not FileIO.FileSystem.DirectoryExists(Raiz) Then
            FileIO.FileSystem.CreateDirectory(Raiz)
            FileIO.FileSystem.CreateDirectory(Enviando)
            FileIO.FileSystem.CreateDirectory(Enviado)
        End If

        Fichero = Dir(Raiz & "*.mailto", vbArchive)

        If Not Fichero = "" Then

            Dim MyStreamReader As StreamReader
            Dim strFichero As String
            MyStreamReader = FileIO.FileSystem.OpenTextFileReader(Raiz & Fichero)
            strFichero = GetTrozoOk(MyStreamReader.ReadLine())


            MyStreamReader.Close()

            FileIO.FileSystem.MoveFile(Raiz & Fichero, Enviando & Fichero)
            FileIO.FileSystem.MoveFile(Raiz & strFichero, Enviando & strFichero)

            BuscarCorreoYMover = True
        Else
            BuscarCorreoYMover = False
        End If


    End Function

#End Region


#Region "Busquedas en envios de vtas."

    Private Function DimeDocGenerador(ByVal DocOrigen As Long) As Long
        Dim Generador As Long
        Dim SQL As String
        Dim Trozos As Data.DataTable

        Generador = 0
        SQL = "Select DocGenerador From Albaran_Venta Where Albaran_Venta=" & DocOrigen
        Trozos = modDatos.DTConsultar(SQL, Nothing)
        If Trozos.Rows.Count > 0 Then
            Generador = Val(Trozos.Rows(0).Item("DocGenerador") & "")
        End If
        Return Generador
    End Function

    Private Sub BuscarEnBD()
        Dim I As Integer
        Try
            Dim Busca As String

            Busca = "Select * From Albaran_EnvioMail Where EnviarMail=1 and MailEnviado is null And EnVentas = 1 order by IDRegistro"
            Dim DT As Data.DataTable
            DT = modDatos.DTConsultar(Busca, Nothing)

            Dim Texto As String
            Texto = "Mensaje enviado automáticamente. No responda a este correo. <BR><BR>"
            Texto = Texto & "El día %fechadoc% hemos realizado el envío de su pedido correspondiente al ALBARAN %documento% con la siguiente mercancía: <BR>"

            Dim Asunto As String
            Dim Mailto As String
            Dim MQL As String
            Dim TrozosPromocion As Data.DataTable
            Dim MensajeToPrv As String
            Dim CamposHtml As String
            Dim FechaDoc As DateTime
            Dim DocPedido, DocFuente, DocGenerador As Long
            For I = 0 To DT.Rows.Count - 1
                DocPedido = Val(DT.Rows(I).Item("Documento") & "")
                Mailto = DT.Rows(I).Item("Mailto") & ""
                DocGenerador = DimeDocGenerador(DocPedido)
                DocFuente = DocPedido
                FechaDoc = If(IsDBNull(DT.Rows(I).Item("F_Solicitud")), Now.Date, DT.Rows(I).Item("F_Solicitud"))
                CamposHtml = modDatos.GenerarHtml("GetLineasEnvioMailPedido " & DocFuente)
                Asunto = Replace(Texto, "%fecha%", Now.Date, 1, -1, vbTextCompare)
                Asunto = Replace(Asunto, "%fechadoc%", FechaDoc.Date, 1, -1, vbTextCompare)
                Asunto = Replace(Asunto, "%documento%", DocPedido, 1, -1, vbTextCompare)

                MensajeToPrv = "<html><body><b><i>"
                MensajeToPrv = MensajeToPrv & Asunto & "</i></b> " & vbNewLine & CamposHtml

                ' Obtenemos los datos de PENDIENTES DE SERVIR si es que existen

                If Not DocGenerador = 0 Then
                    MensajeToPrv = MensajeToPrv & "<br><br>La mercancía que está PENDIENTE DE SERVIR y relacionada con este pedido es: <BR><BR>"
                    Dim HtmlPendiente As String
                    HtmlPendiente = modDatos.GenerarHtml("GetLineasEnvioMailPedidoPendiente " & DocGenerador)
                    MensajeToPrv = MensajeToPrv & HtmlPendiente & "Pueden existir otros pedidos pendientes no indicados aquí."
                End If

                ' Promoción
                MQL = "Select top 1 MailPromocion from MailPromocion Where (f_Fin is null or F_Fin >='" & Now.Date & "') and (F_Desde is null or F_Desde <='" & Now.Date & "') ORDER BY IDLinea Desc"
                TrozosPromocion = modDatos.DTConsultar(MQL, Nothing)
                If TrozosPromocion.Rows.Count > 0 Then
                    MensajeToPrv = MensajeToPrv & "<br><br>"
                    MensajeToPrv = MensajeToPrv & TrozosPromocion.Rows(0).Item(0) & ""
                    MensajeToPrv = MensajeToPrv & "<br><br>"
                End If

                MensajeToPrv = MensajeToPrv & "</body></html>"

                Mailto = Trim(Mailto)
                If Mailto = "" Then
                    Dim Error2 As String
                    Error2 = clsIni.LeerIni("MailEnvioMercanciaError")
                    If Error2 = "" Then
                        MsgBox("Complete el parámetro MailEnvioMercanciaError para indicar a quién notificar la falta de mail de destino.", MsgBoxStyle.Critical)
                    Else
                        If Me.EnviarMailPorServidorSqlServer(Error2, "Falta MAIL para notificar esta salida", MensajeToPrv, DocFuente) Then
                            ' Marcamos el envio ok
                            modDatos.EjecutarNonQuery("SetEnvioMailVentaProcesado " & DocFuente, Nothing)
                        Else
                            ' Marcamos el error
                            modDatos.EjecutarNonQuery("SetEnvioMailVentaProcesadoError " & DocFuente, Nothing)
                        End If
                    End If
                Else
                    Dim MailFrom As String
                    MailFrom = clsIni.LeerIni("MailEnvioMercanciaOK")
                    If Me.EnviarMailPorServidorSqlServer(Mailto, "Envio de pedido nº" & DocFuente, MensajeToPrv, DocFuente, "", "", MailFrom) Then
                        ' Marcamos el envio ok
                        modDatos.EjecutarNonQuery("SetEnvioMailVentaProcesado " & DocFuente, Nothing)
                    Else
                        ' Marcamos el error
                        modDatos.EjecutarNonQuery("SetEnvioMailVentaProcesadoError " & DocFuente, Nothing)
                    End If
                End If

            Next

        Catch ex As Exception
            MiMsg(ex.Message)
        End Try
    End Sub

    Public Function EnviarMailPorServidorSqlServer(ByVal strTo As String, ByVal strSubject As String, ByVal strMessageBody As String, ByVal Documento As Long, Optional ByVal strAttachmentPaths As String = "", Optional ByVal strCC As String = "", Optional ByVal strBCC As String = "") _
                    As Boolean

        Try
            Dim Retorno As Boolean
            Retorno = EnviarMaiSM.clsSendMail.SendMail(txtFrom.Text, strTo, strSubject, strMessageBody, txtUsuario.Text, txtClave.Text, txtSMTP.Text, "", strCC, strBCC, CheckUsarOutlook.Checked)
            If Not Retorno Then
                Return False
            Else
                AddEnviado("Ok.Doc:" & Documento, "Tabla Albaran_EnvioMail", "CC:" & strCC & " CCO:" & strBCC, strTo, "0")
                Return True
            End If
        Catch ex As Exception
            Try
                HacerVisible()
                AddEnviado(ex.Message, "Doc:" & Documento, "Error al enviar mail Sql Server", strTo, "1")
                EnviarError(ex.Message, strTo)
            Catch ex2 As Exception
                AddEnviado(ex2.Message, "Doc:" & Documento, "Error al notificar error mail Sql Server", strTo, "1")
            End Try
            Return False
        End Try
    End Function

    Private Function EnviarError(ByVal MensajeError As String, ByVal strTo As String) As Boolean
        DetenidoPorError = True
        Try
            Dim Retorno As Boolean
            Retorno = EnviarMaiSM.clsSendMail.SendMail(txtFrom.Text, txtMailError.Text, "Error en servidor envio mails a:" & strTo, MensajeError, txtUsuario.Text, txtClave.Text, txtSMTP.Text, "", "", "", CheckUsarOutlook.Checked)
            If Not Retorno Then
                EnviarError = False
            Else
                EnviarError = True
            End If
        Catch ex2 As Exception
            AddEnviado(ex2.Message, If(ex2.InnerException IsNot Nothing, ex2.InnerException.Message, ""), "Error al notificar error mail Sql Server", txtMailError.Text, "1")
            EnviarError = False
        End Try
        DetenidoPorError = False
    End Function

#End Region

    Private TState As Boolean
    Private ErrInLw As Integer = 0
    Private UltimoMailAAdmin As Date
    Private DetenidoPorError As Boolean
    Private Busquedas As Long
    Private ColorOriginal As Color


    Private Sub cmdDetener_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDetener.Click
        Detener()
    End Sub

    Private Sub Detener()
        Timer1.Enabled = False
        PictureBox1.Visible = False
        cmdComenzar.Enabled = True
        cmdDetener.Enabled = False
    End Sub

    Private Sub txtUsuario_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtUsuario.Validated
        ' Añadimos Nombre si es que no ha sido añadido.
        If txtTo.Text = "" Then txtTo.Text = txtUsuario.Text
        If txtFrom.Text = "" Then txtFrom.Text = txtUsuario.Text
        If txtSMTP.Text = "" Then
            Dim Dom As Long
            Dom = InStr(txtUsuario.Text, "@")
            If Dom > 0 Then
                txtSMTP.Text = "mail." & txtUsuario.Text.Substring(Dom)
            End If
        End If
    End Sub

    Private Sub txtSMTP_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSMTP.TextChanged

    End Sub

    Private Sub lblCarpeta_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCarpeta.Click
        System.Diagnostics.Process.Start(lblCarpeta.Text)
    End Sub

    Private RutaBase As String = Application.StartupPath

    Public Sub New()

        Raiz = RutaBase & "\Envios\"
        Enviando = RutaBase & "\Enviando\"
        Enviado = RutaBase & "\Enviado\"
        Fallidos = RutaBase & "\Fallidos\"
        ShellEntrada = RutaBase & "\ShellEntrada\"
        ShellProcesados = RutaBase & "\ShellProcesados\"

        FilePath = RutaBase & "\Logs"
        ' Date to string
        FileLog = RutaBase & "\Logs\" & Format(DateTime.Now, "yyyyMMdd") & ".log"

        Try
            InitializeComponent()
            txtUsuario.Text = clsIni.LeerIni("Usuario")
            txtSMTP.Text = clsIni.LeerIni("SMTP")
            txtClave.Text = clsIni.LeerIni("Clave")
            txtTo.Text = clsIni.LeerIni("TestMailTo")
            txtFrom.Text = clsIni.LeerIni("TestMailFrom")
            txtMailError.Text = clsIni.LeerIni("MailError")

            CheckUsarOutlook.Checked = clsIni.LeerIniBoolean("UsarOutLook", False)
            CheckMailAdmin.Checked = clsIni.LeerIniBoolean("EnviarMailAdmin", True)
            CheckFiles.Checked = clsIni.LeerIniBoolean("DetectarFicheros", True)
            CheckTabla.Checked = clsIni.LeerIniBoolean("DetectarTabla", True)
            CheckShell.Checked = clsIni.LeerIniBoolean("DetectarShell", True)
            lblCarpeta.Text = Application.StartupPath
            Me.Text = "Envio MAILS directos por SMTP. Versión: " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Revision

            Timer1.Interval = 5000
            Comenzar()
        Catch ex As Exception
            Detener()
            MiMsg(ex.Message)
        End Try

    End Sub

End Class
