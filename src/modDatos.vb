' Runs SQL Server queries and commands over one connection that the module keeps, and turns query
' results into an HTML table. EjecutarNonQuery and DTConsultar both build their command through
' ObtenerCommandParametros, which binds dictionary entries as parameters on a command tied to the
' connection from GetConexion. DTConsultar reads results into a DataTable through a small
' DbDataAdapter subclass, and GenerarHtml builds its markup from DTConsultar's output. The
' connection string comes from clsIni.
Option Compare Text
Option Explicit On
Imports System
Imports System.Windows.Forms
Imports System.Data.SqlClient

Module modDatos

    ''' <summary>
    ''' Shared by every command this module creates, so all of them run on the same connection.
    ''' </summary>
    Private _Conexion As SqlClient.SqlConnection

    ''' <summary>
    ''' Returns the count that ExecuteNonQuery reports, which is -1 for statements that affect no
    ''' rows, such as DDL.
    ''' </summary>
    Public Function EjecutarNonQuery(ByVal consulta As String, ByVal dictParam As Dictionary(Of String, Object)) As Integer
        Dim cmd As SqlCommand = ObtenerCommandParametros(consulta, dictParam)
        Return cmd.ExecuteNonQuery()
    End Function


    ''' <summary>
    ''' The SQL runs with no parameters. A result with 2 columns and 3 rows gives one header row of
    ''' 2 TH cells and then 3 rows of 2 TD cells each.
    ''' </summary>
    Public Function GenerarHtml(ByVal Sql As String) As String
        Dim tdata As DataTable = modDatos.DTConsultar(Sql)
        Dim counter As Long
        Dim colCounter As Integer
        Dim myColumn As DataColumn
        Dim strTable As String
        strTable = "<TABLE BORDER=""2"">" & ControlChars.CrLf
        'load the column headers
        strTable = strTable & "<TR>" & ControlChars.CrLf
        For Each myColumn In tdata.Columns
            strTable = strTable & "<TH>" & Net.WebUtility.HtmlEncode(myColumn.ColumnName) & "</TH>" & ControlChars.CrLf
        Next
        strTable = strTable & "</TR>" & ControlChars.CrLf
        'iterate through every row in the table
        For counter = 0 To tdata.Rows.Count - 1
            strTable = strTable & "<TR>" & ControlChars.CrLf
            '...and every column in each row
            For colCounter = 0 To tdata.Columns.Count - 1
                ' Appending an empty string turns the cell value into text before it is
                ' HTML-encoded, so markup stored in the data shows as literal text.
                strTable = strTable & "<TD>" & Net.WebUtility.HtmlEncode(tdata.Rows(counter).Item(colCounter) & "") & "</TD>" & ControlChars.CrLf
            Next
            strTable = strTable & "</TR>" & ControlChars.CrLf
        Next
        strTable = strTable & "</TABLE>" & ControlChars.CrLf
        Return strTable
    End Function

    ''' <summary>
    ''' Opens the connection on first use and returns the same instance while it stays open; a
    ''' connection that the server has closed is replaced by a new one. If opening
    ''' fails, the field is reset so the next call tries again. The original error text, stack trace
    ''' included, becomes the new exception's message.
    ''' </summary>
    Public Function GetConexion() As SqlClient.SqlConnection
        Try
            If Not _Conexion Is Nothing AndAlso _Conexion.State = ConnectionState.Open Then
                Return _Conexion
            End If
            _Conexion = New SqlClient.SqlConnection(GetConnectionString())
            _Conexion.Open()
            Return _Conexion
        Catch ex As Exception
            _Conexion = Nothing
            Throw New Exception(ex.ToString)
        End Try
    End Function

    Private Function GetConnectionString() As String
        ' The connection string is whatever clsIni.LeerIni returns for the key "Provider".
        Return clsIni.LeerIni("Provider")
    End Function


    Public Function DTConsultar(ByVal consulta As String, Optional ByVal dictParam As Dictionary(Of String, Object) = Nothing) As DataTable
        Try
            Dim cmd As SqlCommand = ObtenerCommandParametros(consulta, dictParam)
            Dim dt As New DataTable
            ' The Using block disposes the reader when Return leaves the block.
            Using r As SqlDataReader = cmd.ExecuteReader()
                Dim dra As clsUtilesCapaDatos.DataReaderAdapter
                dra = New clsUtilesCapaDatos.DataReaderAdapter
                ' Fill reads the reader's rows and builds the table's columns from its schema.
                dra.FillFromReader(dt, r)
                dt.Load(r)
                Return dt
            End Using
        Catch ex As Exception
            ' Only the message and the original exception's InnerException are kept. The original
            ' exception type and its stack trace are lost.
            Throw New Exception(ex.Message, ex.InnerException)
        End Try
    End Function

    Private Function ObtenerCommandParametros(ByVal consulta As String, ByVal dictParam As Dictionary(Of String, Object)) As SqlClient.SqlCommand
        Try
            ' Calling GetConexion here opens or reuses the shared connection before any parameters
            ' are bound.
            Dim cmd As SqlCommand = New SqlClient.SqlCommand(consulta, GetConexion())
            If Not dictParam Is Nothing Then
                For Each k As String In dictParam.Keys
                    ' Each dictionary key becomes the parameter name, so it must match a
                    ' placeholder in the SQL, such as "@id". AddWithValue infers the parameter
                    ' type from the value.
                    cmd.Parameters.AddWithValue(k, dictParam(k))
                Next
            End If
            Return cmd
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        End Try
    End Function


    Public Class clsUtilesCapaDatos
        ''' <summary>
        ''' Makes DbDataAdapter's protected Fill(DataTable, IDataReader) callable from outside the
        ''' class.
        ''' </summary>
        Public Class DataReaderAdapter
            Inherits System.Data.Common.DbDataAdapter

            Public Function FillFromReader(ByVal dataTable As DataTable, ByVal dataReader As IDataReader) As Integer
                Return Me.Fill(dataTable, dataReader)
            End Function

            ''' <summary>
            ''' These row-update hooks are required overrides. Here the factories return Nothing and
            ''' the handlers do nothing, so only the Fill path does any work.
            ''' </summary>
            Protected Overrides Function CreateRowUpdatedEvent(ByVal dataRow As DataRow, _
                ByVal command As IDbCommand, ByVal statementType As StatementType, ByVal tableMapping _
                As System.Data.Common.DataTableMapping) As System.Data.Common.RowUpdatedEventArgs
                Return Nothing
            End Function

            Protected Overrides Function CreateRowUpdatingEvent(ByVal dataRow As DataRow, ByVal _
                command As IDbCommand, ByVal statementType As StatementType, ByVal tableMapping As _
                System.Data.Common.DataTableMapping) As System.Data.Common.RowUpdatingEventArgs
                Return Nothing
            End Function

            Protected Overrides Sub OnRowUpdated(ByVal value As System.Data.Common.RowUpdatedEventArgs)
            End Sub

            Protected Overrides Sub OnRowUpdating(ByVal value As System.Data.Common.RowUpdatingEventArgs)
            End Sub

        End Class
    End Class

End Module
