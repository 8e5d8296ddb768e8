' Shared helpers: text-to-boolean conversion for settings, extraction of the WHERE clause from a
' SQL string, folder creation, and export of a DataGridView to a visible Excel workbook. The file
' also holds a ListView comparer whose sort direction is shared across instances, so that repeated
' sorts on one column alternate between ascending and descending.
Option Compare Text
Public Class clsUtiles


    ''' <summary>
    ''' An empty string returns RtSiVacio; otherwise only the first character counts,
    ''' case-insensitively, so "Si", "true" and "1" give True while "No" or "x" give False.
    ''' </summary>
    Public Shared Function ToBoolean(ByVal Valor As Object, Optional ByVal RtSiVacio As Boolean = False) As Boolean

        ToBoolean = False
        Select Case Valor.ToString
            Case ""
                Return RtSiVacio
            Case Else
                Select Case UCase(Left(Valor.ToString, 1))
                    Case "S", "T", "1"
                        Return True
                    Case Else
                        Return False
                End Select
        End Select

    End Function


    ''' <summary>
    ''' Returns the text from the last " WHERE " up to the last " ORDER BY ", without the leading
    ''' space, or "" when there is no WHERE.
    ''' </summary>
    Public Shared Function GetWhere(ByVal Sql As String) As String

        Dim NPosWhere As Long
        Dim NPosOrder As Long


        ' vemos si trae WHERE
        NPosWhere = InStrRev(Sql, " WHERE ", , CompareMethod.Text)
        NPosOrder = InStrRev(Sql, " ORDER BY ", , CompareMethod.Text)

        If NPosWhere = 0 Then
            Return ""
        End If

        If NPosOrder <> 0 Then
            Dim nLen As Long
            ' For "SELECT * FROM T WHERE A=1 ORDER BY B", NPosWhere is 16 and NPosOrder is 26
            ' (both 1-based), so Substring(16, 9) returns "WHERE A=1".
            nLen = NPosOrder - NPosWhere - 1

            Return Sql.Substring(NPosWhere, nLen)
        Else

            Return Sql.Substring(NPosWhere)
        End If


    End Function

    Public Shared Sub NTS_CrearDirectorio(ByVal Directorio As String)

        Dim di As IO.DirectoryInfo
        di = New IO.DirectoryInfo(Directorio)
        If Not di.Exists Then
            di.Create()
        End If

    End Sub

    Public Shared Function GridAExcel(ByVal ElGrid As System.Windows.Forms.DataGridView) As Boolean


        Dim oXL As Object
        Dim oWb As Object
        Dim oSheet As Object

        ' This is created outside the Try, so a failure to start Excel reaches the caller instead
        ' of the message box.
        oXL = CreateObject("Excel.Application")

        Try
            ' Create new workbook and sheet.
            oWb = oXL.Workbooks.Add
            oSheet = oWb.Worksheets.Add

            ' Create column headings.
            Dim CantCol As Integer = ElGrid.ColumnCount
            Dim CantFil As Integer = ElGrid.RowCount
            Dim NCol As Integer
            Dim NFil As Integer


            ' Row 1 holds each column's Name, not its header text; Excel cell indexes are 1-based
            ' while grid indexes are 0-based.
            For NCol = 1 To CantCol
                oSheet.Cells.Item(1, NCol) = ElGrid.Columns(NCol - 1).Name.ToString
            Next


            For NFil = 0 To CantFil - 1
                For NCol = 0 To CantCol - 1
                    ' Grid row NFil goes to sheet row NFil + 2, below the heading row.
                    oSheet.Cells.Item(NFil + 2, NCol + 1) = ElGrid.Rows(NFil).Cells(NCol).Value
                Next
            Next


            oSheet.Rows.Item(1).Font.Bold = 1
            oSheet.Rows.Item(1).HorizontalAlignment = 3
            oSheet.Columns.AutoFit()
            ' Make sure Excel is visible and give user control
            ' of Microsoft Excel's lifetime.
            oXL.Application.Visible = True

            ' Make sure you release object references.
            oSheet = Nothing
            oWb = Nothing
            oXL = Nothing
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error al exportar a Excel")
            Return False
        End Try

        Return True

    End Function

End Class

    ''' <summary>
    ''' This class is an implementation of the 'IComparer' interface.
    ''' </summary>
    Friend Class ListViewItemComparer
        Implements IComparer
        Private col As Integer
        ''' <summary>
        ''' These are shared, so the direction and the last column persist from one comparer
        ''' instance to the next.
        ''' </summary>
        Private Shared Orden As Boolean = False
        Private Shared Columna As Integer

        ''' <summary>
        ''' Toggles the direction without recording a column and always sorts by the first column.
        ''' </summary>
        Public Sub New()
            Orden = Not Orden
            col = 0
        End Sub

        ''' <summary>
        ''' Columna starts at 0. New(2) resets Orden to False and then toggles it to True, which
        ''' sorts ascending; a second New(2) toggles it to False, which sorts descending; New(3)
        ''' then starts ascending again.
        ''' </summary>
        Public Sub New(ByVal column As Integer)
            If column <> Columna Then
                Orden = False
            End If
            Columna = column
            Orden = Not Orden
            col = column
        End Sub

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer _
                Implements IComparer.Compare
            If Orden Then
                ' Subitems are compared as text, so "10" sorts before "9".
                Return [String].Compare(CType(x, ListViewItem).SubItems(col).Text, CType(y, ListViewItem).SubItems(col).Text)
            Else
                Return [String].Compare(CType(y, ListViewItem).SubItems(col).Text, CType(x, ListViewItem).SubItems(col).Text)
            End If
        End Function
End Class
