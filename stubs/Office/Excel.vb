' Stand-in for Excel on machines without it: CreateObject("Excel.Application") finds this class in
' the program's folder. Making it visible writes each sheet's cells as tab-separated text to
' Excel/<id>.txt beside the program; fonts, alignment and column widths are taken and not shown.
Namespace Excel

    Public Class Application
        Public ReadOnly Workbooks As New Workbooks

        Public ReadOnly Property Application As Application
            Get
                Return Me
            End Get
        End Property

        ''' <summary>
        ''' Visible cannot be read here, unlike in Excel, and setting it to False does nothing.
        ''' </summary>
        Public WriteOnly Property Visible As Boolean
            Set(ByVal value As Boolean)
                If value Then
                    For Each hoja As Worksheet In Workbooks.Libros.SelectMany(Function(l) l.Worksheets.Hojas)
                        hoja.Escribir()
                    Next
                End If
            End Set
        End Property
    End Class

    Public Class Workbooks
        Friend ReadOnly Libros As New List(Of Workbook)

        Public Function Add() As Workbook
            Libros.Add(New Workbook)
            Return Libros.Last
        End Function
    End Class

    Public Class Workbook
        Public ReadOnly Worksheets As New Worksheets
    End Class

    Public Class Worksheets
        Friend ReadOnly Hojas As New List(Of Worksheet)

        Public Function Add() As Worksheet
            Hojas.Add(New Worksheet)
            Return Hojas.Last
        End Function
    End Class

    Public Class Worksheet
        Public ReadOnly Cells As New Cells
        Public ReadOnly Rows As New Lines
        Public ReadOnly Columns As New Lines

        Friend Sub Escribir()
            Dim archivo As String = Path.Combine(Path.GetDirectoryName(GetType(Worksheet).Assembly.Location), "Excel", Guid.NewGuid().ToString("N") & ".txt")
            Directory.CreateDirectory(Path.GetDirectoryName(archivo))
            Using salida As New StreamWriter(archivo)
                For fila As Integer = 1 To Cells.Filas
                    salida.WriteLine(String.Join(vbTab, Enumerable.Range(1, Cells.Columnas).Select(Function(columna) Cells.Item(fila, columna))))
                Next
            End Using
        End Sub
    End Class

    Public Class Cells
        Private ReadOnly Valores As New Dictionary(Of String, Object)
        Friend Filas, Columnas As Integer

        ''' <summary>
        ''' In Excel, Cells(row, column) gives a Range object; here it holds the bare value, and an
        ''' unset cell reads as Nothing.
        ''' </summary>
        Public Property Item(ByVal fila As Integer, ByVal columna As Integer) As Object
            Get
                Dim valor As Object = Nothing
                Valores.TryGetValue(fila & "," & columna, valor)
                Return valor
            End Get
            Set(ByVal value As Object)
                Valores(fila & "," & columna) = value
                Filas = Math.Max(Filas, fila)
                Columnas = Math.Max(Columnas, columna)
            End Set
        End Property
    End Class

    ' Rows and Columns: the format that GridAExcel sets has nothing to show in plain text.
    Public Class Lines
        Public HorizontalAlignment As Object
        Public ReadOnly Font As New Font

        ''' <summary>
        ''' Any index gives this same object, unlike Excel, where each index gives its own Range.
        ''' </summary>
        Public Function Item(ByVal indice As Integer) As Lines
            Return Me
        End Function

        Public Sub AutoFit()
        End Sub
    End Class

    Public Class Font
        Public Bold As Object
    End Class
End Namespace
