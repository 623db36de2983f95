' Wraps a query's DataTable so script code can read it as a two-dimensional array, by row number
' and by column number or name, and wraps single DataRows the same way. Each typed getter first
' fetches the raw cell through getValue, which turns any lookup failure into Nothing but passes a
' database NULL through as DBNull. The shared pObjValue2 converters then map the cell to a string,
' number, boolean or date. Nothing and DBNull are kept apart so the converters can treat a missing
' cell and a NULL cell separately. Both wrapper classes use these same converters, so a change
' there alters both.
Option Explicit On

Imports _Comunes
Imports System.Data.SqlClient
Imports Microsoft.JScript


''' <summary>
''' Esta clase esta pensada para que desde el script podamos utilizar un array bidimensional indexando mediante numeros o nombres de columnas.
''' </summary>
''' <remarks></remarks>
Public Class cCalcBdResult
    ''' <summary>
    ''' Table read by every accessor; isEmpty is the only member that checks it for Nothing.
    ''' </summary>
    Protected pDT As System.Data.DataTable

    Public Sub New(ByVal aDT As Data.DataTable)
        pDT = aDT
    End Sub

    ''' <summary>
    ''' Hands out the held table itself, so changes made through it are seen by this wrapper.
    ''' </summary>
    Public ReadOnly Property ___DataTable() As Data.DataTable
        Get
            Return pDT
        End Get
    End Property


    ''' <summary>
    ''' Reads Rows.Count straight from the table, with no check for a missing table, unlike isEmpty.
    ''' </summary>
    Public ReadOnly Property size() As Integer
        Get
            Return pDT.Rows.Count
        End Get
    End Property

    ''' <summary>
    ''' A missing table or missing row collection counts as empty, as does a table with zero rows.
    ''' </summary>
    Public ReadOnly Property isEmpty() As Boolean
        Get
            If pDT Is Nothing Then
                Return True
            Else
                If (pDT.Rows Is Nothing) Then
                    Return True
                Else
                    Return pDT.Rows.Count <= 0
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Any index below 0 or at or past the row count gives Nothing rather than an error; for
    ''' example, with 3 rows, index 3 returns Nothing.
    ''' </summary>
    Public Function getRow(ByVal rowindex) As cCalcBdRowResult
        If (rowindex < 0) _
            Or (rowindex >= pDT.Rows.Count) Then
            Return Nothing
        Else
            Return New cCalcBdRowResult(pDT.Rows(rowindex))
        End If
    End Function

    ''' <summary>
    ''' A bad row index, a bad column position or a missing table all end in the catch and give
    ''' Nothing; a NULL cell comes back as DBNull.Value.
    ''' </summary>
    Public Function getValue(ByVal rowindex As Integer, ByVal pos As Integer) As Object
        Dim _res As Object
        Try
            _res = pDT.Rows(rowindex)(pos)
        Catch ex As Exception

            Return Nothing
        Finally
        End Try
        Return _res
    End Function
    ''' <summary>
    ''' Same as the numeric overload, but the column is looked up by name; an unknown name gives
    ''' Nothing.
    ''' </summary>
    Public Function getValue(ByVal rowindex As Integer, ByVal pos As String) As Object
        Dim _res As Object
        Try
            _res = pDT.Rows(rowindex)(pos)
        Catch ex As Exception
            Return Nothing
        Finally
        End Try
        Return _res
    End Function

    ''' <summary>
    ''' Does exactly the same as getStrAlt with a column name.
    ''' </summary>
    Public Function getStr(ByVal rowindex As Integer, ByVal pos As String, ByVal altValue As String) As String
        Return pObjValue2Str(getValue(rowindex, pos), altValue, True)
    End Function
    Public Function getStrAlt(ByVal rowindex As Integer, ByVal pos As String, ByVal altValue As String) As String
        Return pObjValue2Str(getValue(rowindex, pos), altValue, True)
    End Function
    Public Function getStrAlt(ByVal rowindex As Integer, ByVal pos As Integer, ByVal altValue As String) As String
        Return pObjValue2Str(getValue(rowindex, pos), altValue, True)
    End Function
    ''' <summary>
    ''' DBNull always gives altValue; Nothing gives altValue only when AltValueCuandoError is true.
    ''' For example, with an unknown column and altValue "-", the result is "-".
    ''' </summary>
    Public Shared Function pObjValue2Str(ByVal obj As Object, ByVal altValue As String, ByVal AltValueCuandoError As Boolean) As String
        Try
            If (obj Is Nothing) Then
                Return IIf(AltValueCuandoError, altValue, Nothing)
            ElseIf (obj Is DBNull.Value) Then
                Return altValue
            Else
                Return obj.ToString
            End If
        Catch ex As Exception
            Return IIf(AltValueCuandoError, altValue, Nothing)
        End Try
    End Function

    Public Function getNum(ByVal rowindex As Integer, ByVal pos As String, ByVal altValue As Double) As Double
        Return pObjValue2Num(getValue(rowindex, pos), altValue, True)
    End Function
    Public Function getNum(ByVal rowindex As Integer, ByVal pos As Integer, ByVal altValue As Double) As Double
        Return pObjValue2Num(getValue(rowindex, pos), altValue, True)
    End Function
    ''' <summary>
    ''' Only values that IsNumeric accepts are converted, so "12.5" gives 12.5 and "abc" gives
    ''' altValue. Nothing is not numeric, so it also falls to altValue. When the flag is false, the
    ''' Nothing returned converts to 0.
    ''' </summary>
    Public Shared Function pObjValue2Num(ByVal obj As Object, ByVal altValue As Double, ByVal AltValueCuandoError As Boolean) As Double
        Try
            If obj Is DBNull.Value Then
                Return altValue
            ElseIf IsNumeric(obj) Then
                Return CDbl(obj)
            Else
                Return IIf(AltValueCuandoError, altValue, Nothing)
            End If
        Catch ex As Exception
            Return IIf(AltValueCuandoError, altValue, Nothing)
        End Try
    End Function

    Public Function getBool(ByVal rowindex As Integer, ByVal pos As String, ByVal altValue As Boolean) As Boolean
        Return pObjValue2Bool(getValue(rowindex, pos), altValue, True)
    End Function
    Public Function getBool(ByVal rowindex As Integer, ByVal pos As Integer, ByVal altValue As Boolean) As Boolean
        Return pObjValue2Bool(getValue(rowindex, pos), altValue, True)
    End Function
    ''' <summary>
    ''' Any non-Boolean value is judged by its trimmed text: only "" and "0" are false. So "1", "-1"
    ''' and even the string "false" give True. Nothing makes ToString throw, and the catch then
    ''' returns altValue.
    ''' </summary>
    Public Shared Function pObjValue2Bool(ByVal obj As Object, ByVal altValue As Boolean, ByVal AltValueCuandoError As Boolean) As Boolean
        Try
            If obj Is DBNull.Value Then
                Return altValue
            ElseIf TypeOf obj Is Boolean Then
                Return CBool(obj)
            Else
                If (obj.ToString.Trim = "") Or (obj.ToString.Trim = "0") Then
                    Return False
                Else
                    Return True
                End If
            End If
        Catch ex As Exception
            Return IIf(AltValueCuandoError, altValue, Nothing)
        End Try
    End Function

    Public Function getDate(ByVal rowindex As Integer, ByVal pos As String, ByVal altValue As Date) As Date
        Return pObjValue2Date(getValue(rowindex, pos), altValue, True)
    End Function
    Public Function getDate(ByVal rowindex As Integer, ByVal pos As Integer, ByVal altValue As Date) As Date
        Return pObjValue2Date(getValue(rowindex, pos), altValue, True)
    End Function
    ''' <summary>
    ''' Any other value goes through an implicit conversion to Date; if that fails, the catch
    ''' returns altValue.
    ''' </summary>
    Public Shared Function pObjValue2Date(ByVal obj As Object, ByVal altValue As Date, ByVal AltValueCuandoError As Boolean) As Date
        Try
            If obj Is DBNull.Value Then
                Return altValue
            ElseIf obj Is Nothing Then
                Return IIf(AltValueCuandoError, altValue, Nothing)
            Else
                Return obj
            End If
        Catch ex As Exception
            Return IIf(AltValueCuandoError, altValue, Nothing)
        End Try
    End Function


End Class


''' <summary>
''' Gives one row the same typed access as cCalcBdResult, using its shared converters.
''' </summary>
Public Class cCalcBdRowResult
    Protected pDr As System.Data.DataRow
    Public Sub New(ByVal aDr As Data.DataRow)
        pDr = aDr
    End Sub


    ''' <summary>
    ''' Any failed lookup, such as a column position out of range, returns Nothing instead of
    ''' throwing.
    ''' </summary>
    Public Function getValue(ByVal pos As Integer) As Object
        Try
            Return pDr(pos)
        Catch ex As Exception
            Return Nothing
        Finally
        End Try
    End Function
    Public Function getValue(ByVal pos As String) As Object
        Try
            Return pDr(pos)
        Catch ex As Exception
            Return Nothing
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Uses an empty string as the fallback for a NULL or missing cell.
    ''' </summary>
    Public Function getStr(ByVal ColumnIndex As Integer) As String
        Return cCalcBdResult.pObjValue2Str(getValue(ColumnIndex), String.Empty, True)
    End Function
    Public Function getStr(ByVal ColumnIndex As String) As String
        Return cCalcBdResult.pObjValue2Str(getValue(ColumnIndex), String.Empty, True)
    End Function

    Public Function getStrAlt(ByVal ColumnIndex As Integer, ByVal altValue As String) As String
        Return cCalcBdResult.pObjValue2Str(getValue(ColumnIndex), altValue, True)
    End Function
    Public Function getStrAlt(ByVal ColumnIndex As String, ByVal altValue As String) As String
        Return cCalcBdResult.pObjValue2Str(getValue(ColumnIndex), altValue, True)
    End Function


    ''' <summary>
    ''' Uses 0 as the fallback, so a NULL cell and a real zero read the same; use getNumAlt to tell
    ''' them apart.
    ''' </summary>
    Public Function getNum(ByVal ColumnIndex As Integer) As Double
        Return cCalcBdResult.pObjValue2Num(getValue(ColumnIndex), 0, True)
    End Function
    Public Function getNum(ByVal ColumnIndex As String) As Double
        Return cCalcBdResult.pObjValue2Num(getValue(ColumnIndex), 0, True)
    End Function

    Public Function getNumAlt(ByVal ColumnIndex As Integer, ByVal altValue As Double) As Double
        Return cCalcBdResult.pObjValue2Num(getValue(ColumnIndex), altValue, True)
    End Function
    Public Function getNumAlt(ByVal ColumnIndex As String, ByVal altValue As Double) As Double
        Return cCalcBdResult.pObjValue2Num(getValue(ColumnIndex), altValue, True)
    End Function


    ''' <summary>
    ''' Uses False as the fallback for a NULL or missing cell.
    ''' </summary>
    Public Function getBool(ByVal ColumnIndex As Integer) As Boolean
        Return cCalcBdResult.pObjValue2Bool(getValue(ColumnIndex), False, True)
    End Function
    Public Function getBool(ByVal ColumnIndex As String) As Boolean
        Return cCalcBdResult.pObjValue2Bool(getValue(ColumnIndex), False, True)
    End Function
    Public Function getBool(ByVal ColumnIndex As Integer, ByVal altValue As Boolean) As Boolean
        Return cCalcBdResult.pObjValue2Bool(getValue(ColumnIndex), altValue, True)
    End Function
    Public Function getBool(ByVal ColumnIndex As String, ByVal altValue As Boolean) As Boolean
        Return cCalcBdResult.pObjValue2Bool(getValue(ColumnIndex), altValue, True)
    End Function

    ''' <summary>
    ''' Uses Date.MinValue as the fallback for a NULL or missing cell.
    ''' </summary>
    Public Function getDate(ByVal ColumnIndex As Integer) As Date
        Return cCalcBdResult.pObjValue2Date(getValue(ColumnIndex), Date.MinValue, True)
    End Function
    Public Function getDate(ByVal ColumnIndex As String) As Date
        Return cCalcBdResult.pObjValue2Date(getValue(ColumnIndex), Date.MinValue, True)
    End Function
    Public Function getDate(ByVal ColumnIndex As Integer, ByVal altValue As Date) As Date
        Return cCalcBdResult.pObjValue2Date(getValue(ColumnIndex), altValue, True)
    End Function
    Public Function getDate(ByVal ColumnIndex As String, ByVal altValue As Date) As Date
        Return cCalcBdResult.pObjValue2Date(getValue(ColumnIndex), altValue, True)
    End Function

    ''' <summary>
    ''' True only for 0 up to Columns.Count minus one; with 3 columns, 0 to 2 give True and 3 gives
    ''' False.
    ''' </summary>
    Public Function hasIndex(ByVal ColumnIndex As Integer) As Boolean
        If (ColumnIndex < 0) Then
            Return False
        Else
            Return ColumnIndex < pDr.Table.Columns.Count
        End If
    End Function

    ''' <summary>
    ''' Returns False for a null or empty name; otherwise it trims the name before asking the row's
    ''' table for that column.
    ''' </summary>
    Public Function hasKey(ByVal ColumnName As String) As Boolean
        If cUtilCadena.IsNull(ColumnName) Then
            Return False
        Else
            Return pDr.Table.Columns.Contains(ColumnName.Trim)
        End If
    End Function

End Class
