<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSenderMail
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSenderMail))
        Me.cmdTest = New System.Windows.Forms.Button()
        Me.cmdComenzar = New System.Windows.Forms.Button()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtUsuario = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtClave = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtSMTP = New System.Windows.Forms.TextBox()
        Me.lblMensaje = New System.Windows.Forms.Label()
        Me.cmdDetener = New System.Windows.Forms.Button()
        Me.txtTo = New System.Windows.Forms.TextBox()
        Me.txtFrom = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.lblCarpeta = New System.Windows.Forms.Label()
        Me.ListView1 = New System.Windows.Forms.ListView()
        Me.STIcono = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.CheckFiles = New System.Windows.Forms.CheckBox()
        Me.CheckTabla = New System.Windows.Forms.CheckBox()
        Me.lblBusquedas = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtMailError = New System.Windows.Forms.TextBox()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.CheckMailAdmin = New System.Windows.Forms.CheckBox()
        Me.CheckUsarOutlook = New System.Windows.Forms.CheckBox()
        Me.EnvironmentGetCommandLineArgs = New System.Windows.Forms.TextBox()
        Me.CheckShell = New System.Windows.Forms.CheckBox()
        Me.CheckEjecutando = New System.Windows.Forms.CheckBox()
        Me.cmdFin = New System.Windows.Forms.Button()
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.Panel1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdTest
        '
        Me.cmdTest.Location = New System.Drawing.Point(3, 15)
        Me.cmdTest.Name = "cmdTest"
        Me.cmdTest.Size = New System.Drawing.Size(104, 54)
        Me.cmdTest.TabIndex = 0
        Me.cmdTest.Text = "Enviar mail de prueba y guardar parámetros"
        Me.cmdTest.UseVisualStyleBackColor = True
        '
        'cmdComenzar
        '
        Me.cmdComenzar.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdComenzar.Location = New System.Drawing.Point(278, 115)
        Me.cmdComenzar.Name = "cmdComenzar"
        Me.cmdComenzar.Size = New System.Drawing.Size(221, 63)
        Me.cmdComenzar.TabIndex = 0
        Me.cmdComenzar.Text = "Iniciar servicio peticiones"
        Me.cmdComenzar.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(20, 20)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(132, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Nombre de usuario correo:"
        '
        'txtUsuario
        '
        Me.txtUsuario.Location = New System.Drawing.Point(167, 15)
        Me.txtUsuario.Name = "txtUsuario"
        Me.txtUsuario.Size = New System.Drawing.Size(160, 20)
        Me.txtUsuario.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(24, 43)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(134, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Contraseña usuario correo:"
        '
        'txtClave
        '
        Me.txtClave.Location = New System.Drawing.Point(167, 38)
        Me.txtClave.Name = "txtClave"
        Me.txtClave.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtClave.Size = New System.Drawing.Size(160, 20)
        Me.txtClave.TabIndex = 5
        '
        'Label3
        '
        Me.Label3.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(24, 68)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(49, 13)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "S.M.T.P."
        '
        'txtSMTP
        '
        Me.txtSMTP.Location = New System.Drawing.Point(167, 63)
        Me.txtSMTP.Name = "txtSMTP"
        Me.txtSMTP.Size = New System.Drawing.Size(160, 20)
        Me.txtSMTP.TabIndex = 7
        '
        'lblMensaje
        '
        Me.lblMensaje.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblMensaje.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMensaje.Location = New System.Drawing.Point(1, 409)
        Me.lblMensaje.Name = "lblMensaje"
        Me.lblMensaje.Size = New System.Drawing.Size(666, 36)
        Me.lblMensaje.TabIndex = 8
        Me.lblMensaje.Text = "Estado."
        '
        'cmdDetener
        '
        Me.cmdDetener.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdDetener.Enabled = False
        Me.cmdDetener.Location = New System.Drawing.Point(533, 115)
        Me.cmdDetener.Name = "cmdDetener"
        Me.cmdDetener.Size = New System.Drawing.Size(127, 61)
        Me.cmdDetener.TabIndex = 10
        Me.cmdDetener.TabStop = False
        Me.cmdDetener.Text = "Detener"
        Me.cmdDetener.UseVisualStyleBackColor = True
        '
        'txtTo
        '
        Me.txtTo.Location = New System.Drawing.Point(139, 49)
        Me.txtTo.Name = "txtTo"
        Me.txtTo.Size = New System.Drawing.Size(188, 20)
        Me.txtTo.TabIndex = 10
        '
        'txtFrom
        '
        Me.txtFrom.Location = New System.Drawing.Point(139, 20)
        Me.txtFrom.Name = "txtFrom"
        Me.txtFrom.Size = New System.Drawing.Size(188, 20)
        Me.txtFrom.TabIndex = 11
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(108, 23)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(30, 13)
        Me.Label4.TabIndex = 12
        Me.Label4.Text = "From"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(109, 52)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(20, 13)
        Me.Label5.TabIndex = 13
        Me.Label5.Text = "To"
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel1.Controls.Add(Me.Label5)
        Me.Panel1.Controls.Add(Me.Label4)
        Me.Panel1.Controls.Add(Me.txtFrom)
        Me.Panel1.Controls.Add(Me.txtTo)
        Me.Panel1.Controls.Add(Me.cmdTest)
        Me.Panel1.Location = New System.Drawing.Point(333, 16)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(334, 89)
        Me.Panel1.TabIndex = 14
        '
        'lblCarpeta
        '
        Me.lblCarpeta.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCarpeta.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Underline), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCarpeta.Location = New System.Drawing.Point(1, 391)
        Me.lblCarpeta.Name = "lblCarpeta"
        Me.lblCarpeta.Size = New System.Drawing.Size(666, 20)
        Me.lblCarpeta.TabIndex = 15
        Me.lblCarpeta.Text = "Ruta Instalación:"
        '
        'ListView1
        '
        Me.ListView1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ListView1.Location = New System.Drawing.Point(4, 202)
        Me.ListView1.Name = "ListView1"
        Me.ListView1.Size = New System.Drawing.Size(663, 186)
        Me.ListView1.TabIndex = 16
        Me.ListView1.UseCompatibleStateImageBehavior = False
        '
        'STIcono
        '
        Me.STIcono.Icon = CType(resources.GetObject("STIcono.Icon"), System.Drawing.Icon)
        Me.STIcono.Text = "SendMailX"
        Me.STIcono.Visible = True
        '
        'CheckFiles
        '
        Me.CheckFiles.AutoSize = True
        Me.CheckFiles.Location = New System.Drawing.Point(96, 117)
        Me.CheckFiles.Name = "CheckFiles"
        Me.CheckFiles.Size = New System.Drawing.Size(169, 17)
        Me.CheckFiles.TabIndex = 17
        Me.CheckFiles.Text = "Detectar archivos con correos"
        Me.CheckFiles.UseVisualStyleBackColor = True
        '
        'CheckTabla
        '
        Me.CheckTabla.AutoSize = True
        Me.CheckTabla.Location = New System.Drawing.Point(96, 140)
        Me.CheckTabla.Name = "CheckTabla"
        Me.CheckTabla.Size = New System.Drawing.Size(176, 17)
        Me.CheckTabla.TabIndex = 18
        Me.CheckTabla.Text = "Detectar peticiones SQL Server"
        Me.CheckTabla.UseVisualStyleBackColor = True
        '
        'lblBusquedas
        '
        Me.lblBusquedas.AutoSize = True
        Me.lblBusquedas.Location = New System.Drawing.Point(282, 183)
        Me.lblBusquedas.Name = "lblBusquedas"
        Me.lblBusquedas.Size = New System.Drawing.Size(66, 13)
        Me.lblBusquedas.TabIndex = 19
        Me.lblBusquedas.Text = "Busquedas: "
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = My.Resources.Resources.kbackgammon_engine
        Me.PictureBox1.Location = New System.Drawing.Point(66, 117)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(24, 18)
        Me.PictureBox1.TabIndex = 20
        Me.PictureBox1.TabStop = False
        Me.PictureBox1.Visible = False
        '
        'Label6
        '
        Me.Label6.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(24, 90)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(118, 13)
        Me.Label6.TabIndex = 8
        Me.Label6.Text = "Mail notificación errores"
        '
        'txtMailError
        '
        Me.txtMailError.Location = New System.Drawing.Point(167, 89)
        Me.txtMailError.Name = "txtMailError"
        Me.txtMailError.Size = New System.Drawing.Size(160, 20)
        Me.txtMailError.TabIndex = 9
        '
        'CheckMailAdmin
        '
        Me.CheckMailAdmin.AutoSize = True
        Me.CheckMailAdmin.Location = New System.Drawing.Point(9, 183)
        Me.CheckMailAdmin.Name = "CheckMailAdmin"
        Me.CheckMailAdmin.Size = New System.Drawing.Size(211, 17)
        Me.CheckMailAdmin.TabIndex = 21
        Me.CheckMailAdmin.Text = "Enviar 1 mail al administrador cada día."
        Me.ToolTip1.SetToolTip(Me.CheckMailAdmin, "Enviar un mail al administrador a las 00:00 cada día para comprobar el correcto f" & _
                "uncionamiento del sistema.")
        Me.CheckMailAdmin.UseVisualStyleBackColor = True
        '
        'CheckUsarOutlook
        '
        Me.CheckUsarOutlook.AutoSize = True
        Me.CheckUsarOutlook.Location = New System.Drawing.Point(579, 184)
        Me.CheckUsarOutlook.Name = "CheckUsarOutlook"
        Me.CheckUsarOutlook.Size = New System.Drawing.Size(88, 17)
        Me.CheckUsarOutlook.TabIndex = 23
        Me.CheckUsarOutlook.Text = "Usar Outlook"
        Me.ToolTip1.SetToolTip(Me.CheckUsarOutlook, "Usar OUTLOOK")
        Me.CheckUsarOutlook.UseVisualStyleBackColor = True
        '
        'EnvironmentGetCommandLineArgs
        '
        Me.EnvironmentGetCommandLineArgs.Location = New System.Drawing.Point(9, 429)
        Me.EnvironmentGetCommandLineArgs.Name = "EnvironmentGetCommandLineArgs"
        Me.EnvironmentGetCommandLineArgs.Size = New System.Drawing.Size(658, 20)
        Me.EnvironmentGetCommandLineArgs.TabIndex = 22
        '
        'CheckShell
        '
        Me.CheckShell.AutoSize = True
        Me.CheckShell.Location = New System.Drawing.Point(96, 163)
        Me.CheckShell.Name = "CheckShell"
        Me.CheckShell.Size = New System.Drawing.Size(159, 17)
        Me.CheckShell.TabIndex = 24
        Me.CheckShell.Text = "Detectar SHELL en ficheros"
        Me.CheckShell.UseVisualStyleBackColor = True
        '
        'CheckEjecutando
        '
        Me.CheckEjecutando.AutoSize = True
        Me.CheckEjecutando.Location = New System.Drawing.Point(554, 412)
        Me.CheckEjecutando.Name = "CheckEjecutando"
        Me.CheckEjecutando.Size = New System.Drawing.Size(113, 17)
        Me.CheckEjecutando.TabIndex = 26
        Me.CheckEjecutando.Text = "Shell en ejecución"
        Me.CheckEjecutando.UseVisualStyleBackColor = True
        '
        'cmdFin
        '
        Me.cmdFin.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdFin.Location = New System.Drawing.Point(613, 427)
        Me.cmdFin.Name = "cmdFin"
        Me.cmdFin.Size = New System.Drawing.Size(54, 23)
        Me.cmdFin.TabIndex = 27
        Me.cmdFin.TabStop = False
        Me.cmdFin.Text = "Finalizar"
        Me.cmdFin.UseVisualStyleBackColor = True
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        Me.NotifyIcon1.Text = "NotifyIcon1"
        Me.NotifyIcon1.Visible = True
        '
        'frmSenderMail
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(672, 454)
        Me.Controls.Add(Me.cmdFin)
        Me.Controls.Add(Me.CheckEjecutando)
        Me.Controls.Add(Me.CheckShell)
        Me.Controls.Add(Me.CheckUsarOutlook)
        Me.Controls.Add(Me.EnvironmentGetCommandLineArgs)
        Me.Controls.Add(Me.CheckMailAdmin)
        Me.Controls.Add(Me.txtMailError)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.lblBusquedas)
        Me.Controls.Add(Me.CheckTabla)
        Me.Controls.Add(Me.CheckFiles)
        Me.Controls.Add(Me.ListView1)
        Me.Controls.Add(Me.lblCarpeta)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.lblMensaje)
        Me.Controls.Add(Me.txtSMTP)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.cmdDetener)
        Me.Controls.Add(Me.txtClave)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtUsuario)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cmdComenzar)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmSenderMail"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Envio mail por SMTP.net"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdTest As System.Windows.Forms.Button
    Friend WithEvents cmdComenzar As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtUsuario As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtClave As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtSMTP As System.Windows.Forms.TextBox
    Friend WithEvents lblMensaje As System.Windows.Forms.Label
    Friend WithEvents cmdDetener As System.Windows.Forms.Button
    Friend WithEvents txtTo As System.Windows.Forms.TextBox
    Friend WithEvents txtFrom As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents lblCarpeta As System.Windows.Forms.Label
    Friend WithEvents ListView1 As System.Windows.Forms.ListView
    Friend WithEvents STIcono As System.Windows.Forms.NotifyIcon
    Friend WithEvents CheckFiles As System.Windows.Forms.CheckBox
    Friend WithEvents CheckTabla As System.Windows.Forms.CheckBox
    Friend WithEvents lblBusquedas As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtMailError As System.Windows.Forms.TextBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents CheckMailAdmin As System.Windows.Forms.CheckBox
    Friend WithEvents EnvironmentGetCommandLineArgs As System.Windows.Forms.TextBox
    Friend WithEvents CheckUsarOutlook As System.Windows.Forms.CheckBox
    Friend WithEvents CheckShell As System.Windows.Forms.CheckBox
    Friend WithEvents CheckEjecutando As System.Windows.Forms.CheckBox
    Friend WithEvents cmdFin As System.Windows.Forms.Button
    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon

End Class
