' Stand-in for System.Data.OleDb.OleDbDataAdapter with the Jet/ACE provider reading Excel (Mono has
' no such provider): runs the SELECT on the sheet, read with the NuGet package ExcelDataReader.
Imports System.Text.RegularExpressions

Namespace OleDb

    ''' <summary>
    ''' Fill understands the SELECT that Jet takes on a sheet:
    '''   SELECT [TOP n] col1, [col 2], ... | * FROM [Sheet$] or FROM [Sheet$A5:H100]
    ''' Without a range it reads the sheet from its first row that holds a value; a range gives the
    ''' first and last column and row. With a header (HDR not NO) the first row read names the
    ''' columns (F1, F2, ... where a header cell is empty) and the data start on the next row;
    ''' without a header the columns are F1, F2, ... Columns are looked up by name, without regard
    ''' to case. Empty cells are DBNull, blank rows inside the range are kept, and the values keep
    ''' the type of their cell (text, number as Double, date, Boolean) rather than one type per
    ''' column.
    ''' </summary>
    Public Class OleDbDataAdapter

        Private Shared ReadOnly ReSelect As New Regex("^\s*SELECT\s+(?:TOP\s+(\d+)\s+)?(.+?)\s+FROM\s+\[(.+)\]\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Private Shared ReadOnly ReRango As New Regex("^([A-Z]+)(\d+)(?::([A-Z]+)(\d+))?$", RegexOptions.IgnoreCase)
        Private Shared ReadOnly ReColumna As New Regex("\[([^\]]*)\]|([^,]+)")

        Public Property SelectCommand As OleDbCommand

        ''' <summary>
        ''' Adds the rows as the table "Table" of the DataSet and returns how many there are.
        ''' </summary>
        Public Function Fill(dataSet As DataSet) As Integer
            Dim q As Match = ReSelect.Match(SelectCommand.CommandText)
            If Not q.Success Then Throw New InvalidOperationException("Only SELECT ... FROM [Sheet$range] is understood: " & SelectCommand.CommandText)
            Dim tabla As String = q.Groups(3).Value
            Dim dolar As Integer = tabla.LastIndexOf("$"c)
            If dolar < 0 Then Throw New InvalidOperationException("The sheet name must end in $: " & tabla)
            Dim conexion As OleDbConnection = SelectCommand.Connection
            Dim filas As List(Of Object()) = LeerHoja(conexion.Fichero, tabla.Substring(0, dolar))

            ' The range, as 0-based first and last row and column.
            Dim fila0 As Integer = filas.FindIndex(Function(f) f.Any(Function(v) v IsNot Nothing))
            Dim filaN As Integer = filas.Count - 1
            Dim col0 As Integer = 0
            Dim colN As Integer = If(filas.Count = 0, -1, filas.Max(Function(f) f.Length) - 1)
            If dolar < tabla.Length - 1 Then
                Dim r As Match = ReRango.Match(tabla.Substring(dolar + 1))
                If Not r.Success Then Throw New InvalidOperationException("Bad range: " & tabla)
                col0 = NumeroColumna(r.Groups(1).Value) : fila0 = CInt(r.Groups(2).Value) - 1
                If r.Groups(3).Success Then
                    colN = NumeroColumna(r.Groups(3).Value) : filaN = Math.Min(filaN, CInt(r.Groups(4).Value) - 1)
                End If
            End If
            If fila0 < 0 Then fila0 = filas.Count
            Dim celda = Function(f As Integer, c As Integer) If(f < filas.Count AndAlso c < filas(f).Length, filas(f)(c), Nothing)

            Dim hoja As New DataTable("Table")
            For c As Integer = col0 To colN
                Dim nombre As String = "F" & (c - col0 + 1)
                Dim cabecera As Object = If(conexion.ConCabecera, celda(fila0, c), Nothing)
                If cabecera IsNot Nothing AndAlso cabecera.ToString.Trim <> String.Empty AndAlso Not hoja.Columns.Contains(cabecera.ToString.Trim) Then nombre = cabecera.ToString.Trim
                hoja.Columns.Add(nombre, GetType(Object))
            Next
            If conexion.ConCabecera Then fila0 += 1
            For f As Integer = fila0 To filaN
                Dim fila = f
                hoja.Rows.Add(Enumerable.Range(col0, colN - col0 + 1).Select(Function(c) If(celda(fila, c), DBNull.Value)).ToArray())
            Next

            ' The select list and TOP.
            Dim resultado As New DataTable("Table")
            Dim origen As New List(Of DataColumn)
            For Each m As Match In ReColumna.Matches(q.Groups(2).Value)
                Dim nombre As String = If(m.Groups(1).Success, m.Groups(1).Value, m.Groups(2).Value).Trim
                If nombre = String.Empty Then Continue For
                If nombre = "*" Then
                    origen.AddRange(hoja.Columns.Cast(Of DataColumn))
                ElseIf hoja.Columns.Contains(nombre) Then
                    origen.Add(hoja.Columns(nombre))
                Else
                    Throw New InvalidOperationException("The sheet has no column " & nombre)
                End If
            Next
            For Each c In origen
                resultado.Columns.Add(If(resultado.Columns.Contains(c.ColumnName), "Expr" & (resultado.Columns.Count + 1), c.ColumnName), GetType(Object))
            Next
            Dim tope As Integer = If(q.Groups(1).Success, CInt(q.Groups(1).Value), Integer.MaxValue)
            For Each f As DataRow In hoja.Rows.Cast(Of DataRow).Take(tope)
                resultado.Rows.Add(origen.Select(Function(c) f(c)).ToArray())
            Next
            dataSet.Tables.Add(resultado)
            Return resultado.Rows.Count
        End Function

        ''' <summary>
        ''' Every row of the sheet from row 1, a cell being Nothing where it is empty.
        ''' </summary>
        Private Shared Function LeerHoja(fichero As String, nombreHoja As String) As List(Of Object())
            Using flujo = IO.File.OpenRead(fichero)
                Using lector = ExcelDataReader.ExcelReaderFactory.CreateReader(flujo)
                    Do
                        If String.Equals(lector.Name, nombreHoja, StringComparison.OrdinalIgnoreCase) Then
                            Dim filas As New List(Of Object())
                            While lector.Read()
                                Dim fila(lector.FieldCount - 1) As Object
                                lector.GetValues(fila)
                                filas.Add(fila)
                            End While
                            Return filas
                        End If
                    Loop While lector.NextResult()
                End Using
            End Using
            Throw New InvalidOperationException("The file has no sheet " & nombreHoja)
        End Function

        Private Shared Function NumeroColumna(letras As String) As Integer
            Return letras.ToUpperInvariant().Aggregate(0, Function(n, c) n * 26 + (AscW(c) - AscW("A"c) + 1)) - 1
        End Function

    End Class

End Namespace
