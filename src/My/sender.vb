' Configures how the Windows Forms application starts and provides shared helpers for ini
' settings. MyApplication runs as a single instance with Windows authentication and visual styles,
' opens frmSenderMail as its main form and exits when that form closes. clsIni keeps every key in
' the "Parametros" section of one file whose path Archivo resolves lazily, and LeerIniBoolean
' layers clsUtiles.ToBoolean over LeerIni.
Option Compare Text
Imports System.Net.Mail

Imports System.IO


Namespace My

    Partial Class MyApplication
        Public Sub New()
            MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
            Me.IsSingleInstance = True
            Me.EnableVisualStyles = True
            Me.SaveMySettingsOnExit = True
            Me.ShutDownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
        End Sub

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.SendMailX.frmSenderMail
        End Sub

    End Class


End Namespace

Public Class clsIni


    Private Declare Function GetPrivateProfileStringKey Lib "kernel32" _
    Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, _
                                      ByVal lpKeyName As String, ByVal lpDefault As String, _
                                      ByVal lpReturnedString As String, _
                                      ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    Private Declare Function WritePrivateProfileString Lib "kernel32" _
        Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, _
                            ByVal lpKeyName As String, ByVal lpString As String, _
                            ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Stays empty until the first Archivo read or an explicit assignment; once it is set, the
    ''' default path and the folder creation are skipped.
    ''' </summary>
    Shared m_Ini As String

    Public Shared Property Archivo() As String
        Get
            If m_Ini = "" Then
                ' The default path is the inis subfolder of the startup folder plus
                ' ProductName.ini, and the folder is created here on demand.
                m_Ini = Application.StartupPath & "\inis\" & Application.ProductName & ".ini"
                If Not FileIO.FileSystem.DirectoryExists(System.Windows.Forms.Application.StartupPath & "\inis\") Then
                    FileIO.FileSystem.CreateDirectory(System.Windows.Forms.Application.StartupPath & "\inis\")
                End If
            End If
            Return m_Ini
        End Get
        Set(value As String)
            m_Ini = value
        End Set
    End Property


    Public Shared Function LeerIniBoolean(ByVal LLave As String, ByVal SiBlancoRetornar As Boolean) As Boolean
        Dim Valor As String
        Valor = LeerIni(LLave)

        ' A missing or empty key yields SiBlancoRetornar; otherwise the first letter decides, as
        ' in ToBoolean.
        Return clsUtiles.ToBoolean(Valor, SiBlancoRetornar)


    End Function


    ' Lee una llave de un ini
    Public Shared Function LeerIni(ByVal Llave As String) As String

        Dim elRetorno As Long
        Dim Valor As String
        Dim NameArch As String = "Parametros"

        ' The API writes into this 255-character buffer, so longer values come back truncated; the
        ' terminating null and the leftover spaces are removed below, and Trim also strips any
        ' leading or trailing spaces in the stored value.
        Valor = Space(255)
        ' The empty default makes a missing key or section return an empty string.
        elRetorno = GetPrivateProfileStringKey(NameArch, Llave, "", Valor, Len(Valor), Archivo)

        Valor = Valor.Replace(ControlChars.NullChar, "")

        Valor = Valor.Trim

        Return Valor

    End Function

    ' Graba una llave en un ini
    Public Shared Sub GrabaIni(ByVal Llave As String, ByVal Valor As String)

        Dim elRetorno As Long
        Dim NameArch As String = "Parametros"
        elRetorno = WritePrivateProfileString(NameArch, Llave, Valor, Archivo)

    End Sub

End Class
