' Stand-in for SQL Server in SendMailX's tests and runs: a small TDS server over SQLite.
' mono SqlServer.exe <port> <database file> <schema script, run when the file is new>
' It answers what SendMailX and its tests send through SqlClient: SQL batches (the schema's stored
' procedures called as "Name 123") and sp_executesql with INT, NVARCHAR and DATETIME parameters.
Module TdsServer

    ' TDS packet types
    Public Const PaqueteLote As Byte = &H1          ' SQL batch
    Public Const PaqueteRpc As Byte = &H3           ' RPC
    Public Const PaqueteRespuesta As Byte = &H4     ' tabular result
    Public Const PaqueteLogin As Byte = &H10        ' LOGIN7
    Public Const PaquetePrelogin As Byte = &H12     ' PRELOGIN

    ' TDS tokens
    Public Const TokenColumnas As Byte = &H81       ' COLMETADATA
    Public Const TokenError As Byte = &HAA          ' ERROR
    Public Const TokenLoginAck As Byte = &HAD       ' LOGINACK
    Public Const TokenFila As Byte = &HD1           ' ROW
    Public Const TokenCambioEntorno As Byte = &HE3  ' ENVCHANGE
    Public Const TokenFin As Byte = &HFD            ' DONE

    ' TDS data types. A result column takes the largest type of its values: INTN < FLTN < NVARCHAR.
    Public Const TipoInt As Byte = &H26             ' INTN
    Public Const TipoFloat As Byte = &H6D           ' FLTN
    Public Const TipoDateTime As Byte = &H6F        ' DATETIMN
    Public Const TipoNVarChar As Byte = &HE7        ' NVARCHAR

    ' DONE status bits, and the command that a DONE ends
    Public Const FinConCuenta As Short = &H10       ' DONE_COUNT: the row count is valid
    Public Const FinConError As Short = &H2         ' DONE_ERROR
    Public Const OrdenSelect As Short = &HC1
    Public Const OrdenInsert As Short = &HC3

    Public BaseDeDatos As String

    Sub Main(ByVal argumentos As String())
        Dim puerto As Integer = CInt(argumentos(0))
        BaseDeDatos = argumentos(1)
        Dim esNueva As Boolean = Not File.Exists(BaseDeDatos)
        Dim esquema As New Sesion(Nothing)
        If esNueva Then
            For Each lote As String In Regex.Split(File.ReadAllText(argumentos(2)), "(?im)^\s*GO\s*$")
                If lote.Trim <> "" Then
                    esquema.Ejecutar(lote, Nothing)
                End If
            Next
        End If
        esquema.Cerrar()

        Dim escucha As New TcpListener(IPAddress.Loopback, puerto)
        escucha.Start()
        Console.WriteLine("Listening on 127.0.0.1:" & puerto & ", " & BaseDeDatos)
        Do
            Dim sesion As New Sesion(escucha.AcceptTcpClient())
            Dim hilo As New Threading.Thread(AddressOf sesion.Atender)
            hilo.IsBackground = True
            hilo.Start()
        Loop
    End Sub
End Module

' One client's connection: its own SQLite connection, and the reply being written.
Class Sesion

    Private ReadOnly Conexion As SqliteConnection
    Private ReadOnly Red As NetworkStream
    Private ReadOnly Respuesta As New MemoryStream
    Private ReadOnly Escritor As New BinaryWriter(Respuesta)

    Public Sub New(ByVal cliente As TcpClient)
        Conexion = New SqliteConnection("Data Source=" & BaseDeDatos)
        Conexion.Open()
        ' The schema's procedures, kept with the name of their one parameter
        Comando("CREATE TABLE IF NOT EXISTS Procedimientos (Nombre TEXT PRIMARY KEY COLLATE NOCASE, Parametro TEXT, Cuerpo TEXT)").ExecuteNonQuery()
        If cliente IsNot Nothing Then
            Red = cliente.GetStream()
        End If
    End Sub

    Public Sub Cerrar()
        Conexion.Close()
    End Sub

    Private Function Comando(ByVal consulta As String) As SqliteCommand
        Return New SqliteCommand(consulta, Conexion)
    End Function

    Private Sub Escribir(ByVal ParamArray bytes() As Byte)
        Escritor.Write(bytes)
    End Sub

    ' The TDS packet loop. A request comes in packets of an 8-byte header (type, status, length
    ' big-endian with the header, SPID, packet id, window) and their data; status bit 0x01 marks
    ' the last packet. A pooled connection's first packet has status 0x09, which needs no answer.
    Public Sub Atender()
        Dim lector As New BinaryReader(Red)
        Try
            Do
                Dim cabecera As Byte()
                Dim peticion As New MemoryStream
                Do
                    cabecera = lector.ReadBytes(8)
                    If cabecera.Length < 8 Then
                        Exit Try
                    End If
                    Dim datos As Byte() = lector.ReadBytes(cabecera(2) * 256 + cabecera(3) - 8)
                    peticion.Write(datos, 0, datos.Length)
                Loop Until (cabecera(1) And 1) = 1
                Select Case cabecera(0)
                    Case PaquetePrelogin
                        Prelogin()
                    Case PaqueteLogin
                        Login()
                    Case PaqueteLote
                        Lote(peticion.ToArray())
                    Case PaqueteRpc
                        Rpc(peticion.ToArray())
                End Select
                Responder()
            Loop
        Catch ex As Exception When Not TypeOf ex Is IOException
            Console.WriteLine(ex)
        End Try
        Conexion.Close()
        Red.Close()
    End Sub

    ' The reply goes back in result packets of at most 4096 bytes; the last has status 0x01.
    Private Sub Responder()
        Dim datos As Byte() = Respuesta.ToArray()
        Dim enviados As Integer = 0
        Dim numero As Integer = 1
        Do
            Dim longitud As Integer = Math.Min(4088, datos.Length - enviados)
            Dim ultimo As Byte = If(enviados + longitud = datos.Length, 1, 0)
            Dim cabecera As Byte() = {PaqueteRespuesta, ultimo, (longitud + 8) >> 8, (longitud + 8) And 255, 0, 0, numero And 255, 0}
            Red.Write(cabecera, 0, 8)
            Red.Write(datos, enviados, longitud)
            enviados = enviados + longitud
            numero = numero + 1
        Loop While enviados < datos.Length
        Respuesta.SetLength(0)
    End Sub

    ' PRELOGIN: the options VERSION and ENCRYPTION; encryption 0x02, not supported, so no TLS starts.
    Private Sub Prelogin()
        ' Each option: its number, offset (2) and length (2), big-endian; 0xFF ends the list
        Escribir(0, 0, 11, 0, 6)
        Escribir(1, 0, 17, 0, 1)
        Escribir(&HFF)
        ' VERSION: 15.0, build 0, subbuild 0
        Escribir(15, 0, 0, 0, 0, 0)
        ' ENCRYPTION
        Escribir(2)
    End Sub

    ' LOGIN7: the collation, which the client needs before it sends parameters; LOGINACK; DONE.
    Private Sub Login()
        ' ENVCHANGE: length (2), type 7 (collation), the new one (length 5: LCID 0x0409, sort 0x34), no old one
        Escribir(TokenCambioEntorno, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0)
        ' LOGINACK: length (2), interface 1 (SQL), TDS version 7.4 (big-endian), program name, its version
        Dim programa As String = "SqlServer"
        Escribir(TokenLoginAck)
        Escritor.Write(CShort(10 + programa.Length * 2))
        Escribir(1, &H74, 0, 0, 4)
        Escribir(programa.Length)
        Escritor.Write(Encoding.Unicode.GetBytes(programa))
        Escribir(15, 0, 0, 0)
        Fin(0, 0, 0)
    End Sub

    ' SQL batch: ALL_HEADERS, whose length is in its first 4 bytes, then the SQL as UTF-16.
    Private Sub Lote(ByVal datos As Byte())
        Dim cabeceras As Integer = BitConverter.ToInt32(datos, 0)
        Ejecutar(Encoding.Unicode.GetString(datos, cabeceras, datos.Length - cabeceras), Nothing)
    End Sub

    ' RPC with parameters: sp_executesql, named by its number (0xFFFF, then the number), after
    ' ALL_HEADERS and before the option flags (2). Then each parameter: its name (1-byte count and
    ' UTF-16), a status byte, its type and value. The first is @stmt, the SQL; the second @params,
    ' their declarations; the rest are the values, each after its name.
    Private Sub Rpc(ByVal datos As Byte())
        Dim posicion As Integer = BitConverter.ToInt32(datos, 0) + 6
        Dim parametros As New List(Of Object)
        While posicion < datos.Length
            parametros.Add(Encoding.Unicode.GetString(datos, posicion + 1, datos(posicion) * 2))
            posicion = posicion + datos(posicion) * 2 + 2
            Dim tipo As Byte = datos(posicion)
            Dim valor As Object = DBNull.Value
            Dim longitud As Integer
            If tipo = TipoNVarChar Then
                ' Maximum length (2), collation (5), length (2; 0xFFFF for NULL), UTF-16
                longitud = BitConverter.ToUInt16(datos, posicion + 8)
                posicion = posicion + 10
                If longitud = &HFFFF Then
                    longitud = 0
                Else
                    valor = Encoding.Unicode.GetString(datos, posicion, longitud)
                End If
            ElseIf tipo = TipoInt Or tipo = TipoDateTime Then
                ' Maximum length (1), length (1; 0 for NULL), value
                longitud = datos(posicion + 2)
                posicion = posicion + 3
                If tipo = TipoInt And longitud = 4 Then
                    valor = BitConverter.ToInt32(datos, posicion)
                ElseIf tipo = TipoDateTime And longitud = 8 Then
                    ' Days since 1900-01-01, then three-hundredths of a second since midnight
                    Dim fecha As Date = New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(datos, posicion))
                    valor = fecha.AddMilliseconds(BitConverter.ToUInt32(datos, posicion + 4) * 10 / 3).ToString("yyyy-MM-dd HH:mm:ss")
                End If
            Else
                Throw New NotSupportedException("Parameter type 0x" & Hex(tipo))
            End If
            posicion = posicion + longitud
            parametros.Add(valor)
        End While
        Ejecutar(parametros(1), parametros.Skip(4).ToArray())
    End Sub

    ' Runs a batch on SQLite. A CREATE PROCEDURE is kept in Procedimientos; a call "Name 123" runs
    ' the kept body with 123 as its parameter; other SQL runs as it is, with a short date in quotes
    ' made ISO text, CURRENT_TIMESTAMP made local time and SELECT TOP n made LIMIT n.
    ' The parameters come as name, value, name, value...
    Public Sub Ejecutar(ByVal consulta As String, ByVal parametros As Object())
        Try
            consulta = Regex.Replace(consulta, "^(\s*--.*)+", "")
            Dim procedimiento As Match = Regex.Match(consulta, "(?is)^\s*CREATE\s+PROCEDURE\s+(\w+)\s+(@\w+)\s+\w+\s+AS\s+(.*)$")
            If procedimiento.Success Then
                Dim guardar As SqliteCommand = Comando("INSERT INTO Procedimientos VALUES (@Nombre, @Parametro, @Cuerpo)")
                guardar.Parameters.AddWithValue("@Nombre", procedimiento.Groups(1).Value)
                guardar.Parameters.AddWithValue("@Parametro", procedimiento.Groups(2).Value)
                guardar.Parameters.AddWithValue("@Cuerpo", procedimiento.Groups(3).Value)
                guardar.ExecuteNonQuery()
                Fin(0, 0, 0)
                Return
            End If
            Dim llamada As Match = Regex.Match(consulta, "^\s*(\w+)\s+(\d+)\s*$")
            If llamada.Success Then
                Dim buscar As SqliteCommand = Comando("SELECT Parametro, Cuerpo FROM Procedimientos WHERE Nombre = @Nombre")
                buscar.Parameters.AddWithValue("@Nombre", llamada.Groups(1).Value)
                Using guardado As SqliteDataReader = buscar.ExecuteReader()
                    If guardado.Read Then
                        parametros = {guardado.GetString(0), CLng(llamada.Groups(2).Value)}
                        consulta = guardado.GetString(1)
                    End If
                End Using
            End If
            consulta = Regex.Replace(consulta, "'([^']*)'", AddressOf FechaIso)
            consulta = Regex.Replace(consulta, "(?i)\bCURRENT_TIMESTAMP\b", "datetime('now', 'localtime')")
            Dim primeras As Match = Regex.Match(consulta, "(?is)^(\s*SELECT\s+)TOP\s+(\d+)(.*)$")
            If primeras.Success Then
                consulta = primeras.Groups(1).Value & primeras.Groups(3).Value & " LIMIT " & primeras.Groups(2).Value
            End If

            Dim cmd As SqliteCommand = Comando(consulta)
            If parametros IsNot Nothing Then
                For i As Integer = 0 To parametros.Length - 1 Step 2
                    cmd.Parameters.AddWithValue(parametros(i), parametros(i + 1))
                Next
            End If
            Using lector As SqliteDataReader = cmd.ExecuteReader()
                If lector.FieldCount > 0 Then
                    Filas(lector)
                Else
                    Fin(FinConCuenta, OrdenInsert, lector.RecordsAffected)
                End If
            End Using
        Catch ex As Exception
            Fallo(ex.Message.Trim.Split(ChrW(10)).Last)
        End Try
    End Sub

    ' A short date in quotes, as the program writes Now.Date into its SQL, becomes ISO text.
    Private Function FechaIso(ByVal literal As Match) As String
        Dim formato As DateTimeFormatInfo = CultureInfo.CurrentCulture.DateTimeFormat
        Dim fecha As Date
        If Date.TryParseExact(literal.Groups(1).Value, formato.ShortDatePattern, formato, DateTimeStyles.None, fecha) Then
            Return fecha.ToString("\'yyyy-MM-dd HH:mm:ss\'")
        End If
        Return literal.Value
    End Function

    ' The result: COLMETADATA, a ROW for each row, then DONE with the row count. A column is INT
    ' while its values are whole numbers that fit, FLOAT once one is a real number, else
    ' NVARCHAR(4000), dates as ISO text.
    Private Sub Filas(ByVal lector As SqliteDataReader)
        Dim columnas As Integer = lector.FieldCount
        Dim tipos(columnas - 1) As Byte
        Dim filasLeidas As New List(Of Object())
        While lector.Read
            Dim valores(columnas - 1) As Object
            For columna As Integer = 0 To columnas - 1
                valores(columna) = lector.GetValue(columna)
                If TypeOf valores(columna) Is Date Then
                    valores(columna) = CDate(valores(columna)).ToString("yyyy-MM-dd HH:mm:ss")
                End If
                tipos(columna) = Math.Max(tipos(columna), TipoDe(valores(columna)))
            Next
            filasLeidas.Add(valores)
        End While

        ' COLMETADATA: the column count (2), then each column's user type (4), flags (2: nullable),
        ' type, and name (1-byte count and UTF-16)
        Escribir(TokenColumnas)
        Escritor.Write(CShort(columnas))
        For columna As Integer = 0 To columnas - 1
            Escritor.Write(0)
            Escribir(9, 0)
            Select Case tipos(columna)
                Case TipoInt
                    Escribir(TipoInt, 4)
                Case TipoFloat
                    Escribir(TipoFloat, 8)
                Case Else
                    ' Maximum length 8000 bytes, then the collation
                    tipos(columna) = TipoNVarChar
                    Escribir(TipoNVarChar, &H40, &H1F, 9, 4, &HD0, 0, &H34)
            End Select
            Dim nombre As String = lector.GetName(columna)
            Escribir(nombre.Length)
            Escritor.Write(Encoding.Unicode.GetBytes(nombre))
        Next

        ' ROW: each value, its length first: 0 (INT, FLOAT) or 0xFFFF (NVARCHAR) for NULL
        For Each valores As Object() In filasLeidas
            Escribir(TokenFila)
            For columna As Integer = 0 To columnas - 1
                Dim valor As Object = valores(columna)
                If tipos(columna) = TipoNVarChar Then
                    If IsDBNull(valor) Then
                        Escribir(&HFF, &HFF)
                    Else
                        Dim texto As String = Convert.ToString(valor, CultureInfo.InvariantCulture)
                        Escritor.Write(CShort(texto.Length * 2))
                        Escritor.Write(Encoding.Unicode.GetBytes(texto))
                    End If
                ElseIf IsDBNull(valor) Then
                    Escribir(0)
                ElseIf tipos(columna) = TipoInt Then
                    Escribir(4)
                    Escritor.Write(Convert.ToInt32(valor))
                Else
                    Escribir(8)
                    Escritor.Write(Convert.ToDouble(valor))
                End If
            Next
        Next
        Fin(FinConCuenta, OrdenSelect, filasLeidas.Count)
    End Sub

    ' The TDS type that a value needs: none for NULL, so that the other values decide.
    Private Function TipoDe(ByVal valor As Object) As Byte
        If IsDBNull(valor) Then
            Return 0
        ElseIf TypeOf valor Is Integer Then
            Return TipoInt
        ElseIf TypeOf valor Is Long AndAlso valor >= Integer.MinValue AndAlso valor <= Integer.MaxValue Then
            Return TipoInt
        ElseIf TypeOf valor Is Long Or TypeOf valor Is Double Then
            Return TipoFloat
        End If
        Return TipoNVarChar
    End Function

    ' DONE: status (2), the command that it ends (2), row count (8).
    Private Sub Fin(ByVal estado As Short, ByVal orden As Short, ByVal cuenta As Long)
        Escribir(TokenFin)
        Escritor.Write(estado)
        Escritor.Write(orden)
        Escritor.Write(cuenta)
    End Sub

    ' ERROR: length (2), number (4), state (1), class (1), message (2-byte count and UTF-16), server
    ' and procedure names (1-byte count each), line (4); then DONE with the error bit. The client
    ' throws SqlException and the connection stays usable.
    Private Sub Fallo(ByVal mensaje As String)
        Console.WriteLine("Error: " & mensaje)
        Dim texto As Byte() = Encoding.Unicode.GetBytes(mensaje)
        Escribir(TokenError)
        Escritor.Write(CShort(14 + texto.Length))
        Escritor.Write(50000)
        Escribir(1, 16)
        Escritor.Write(CShort(mensaje.Length))
        Escritor.Write(texto)
        Escribir(0, 0)
        Escritor.Write(1)
        Fin(FinConError, 0, 0)
    End Sub
End Class
