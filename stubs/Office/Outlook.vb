' Stand-in for Outlook on machines without it: CreateObject("Outlook.Application") finds this class
' in the program's folder. A message shown by Display is written, and kept current while the code
' changes it, to Outlook/<id>.txt beside the program; Send marks it sent there.
Namespace Outlook

    Public Class Application

        ''' <summary>
        ''' Returns the Application itself, not a NameSpace object as Outlook does.
        ''' </summary>
        Public Function GetNamespace(ByVal tipo As String) As Object
            Return Me
        End Function

        ''' <summary>
        ''' Any type gives a MailItem here; Outlook gives other kinds of item for other types.
        ''' </summary>
        Public Function CreateItem(ByVal tipo As Integer) As MailItem
            Return New MailItem
        End Function
    End Class

    Public Class MailItem
        Private ReadOnly Archivo As String = Path.Combine(Path.GetDirectoryName(GetType(MailItem).Assembly.Location), "Outlook", Guid.NewGuid().ToString("N") & ".txt")
        Private Mostrado, Enviado As Boolean
        Private Para, Asunto As String
        Private Cuerpo As String = ""
        Public ReadOnly Attachments As New Attachments(Me)
        Public ReadOnly Recipients As New Recipients

        Public Property [To] As String
            Get
                Return Para
            End Get
            Set(ByVal value As String)
                Para = value
                Escribir()
            End Set
        End Property

        Public Property Subject As String
            Get
                Return Asunto
            End Get
            Set(ByVal value As String)
                Asunto = value
                Escribir()
            End Set
        End Property

        Public Property HTMLBody As String
            Get
                Return Cuerpo
            End Get
            Set(ByVal value As String)
                Cuerpo = value
                Escribir()
            End Set
        End Property

        Public Sub Display()
            Mostrado = True
            Escribir()
        End Sub

        Public Sub Send()
            Enviado = True
            Escribir()
        End Sub

        Friend Sub Escribir()
            If Not (Mostrado Or Enviado) Then Return
            Directory.CreateDirectory(Path.GetDirectoryName(Archivo))
            File.WriteAllText(Archivo, "To: " & Para & vbLf & "Subject: " & Asunto & vbLf & "Attachments: " & String.Join(", ", Attachments.Nombres) & vbLf & "Sent: " & Enviado & vbLf & vbLf & Cuerpo)
        End Sub
    End Class

    Public Class Attachments
        Private ReadOnly Mensaje As MailItem
        Friend ReadOnly Nombres As New List(Of String)

        Friend Sub New(ByVal mensaje As MailItem)
            Me.Mensaje = mensaje
        End Sub

        Public Sub Add(ByVal ruta As String)
            Nombres.Add(ruta.Substring(ruta.LastIndexOfAny({"/"c, "\"c}) + 1))
            Mensaje.Escribir()
        End Sub
    End Class

    Public Class Recipients

        ''' <summary>
        ''' Always True here; Outlook gives False when a recipient cannot be resolved.
        ''' </summary>
        Public Function ResolveAll() As Boolean
            Return True
        End Function
    End Class
End Namespace
