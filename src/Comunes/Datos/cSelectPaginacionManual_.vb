Namespace _Comunes
    ''' <summary>
    ''' Consulta leída entera que se recorre por páginas de PageSize filas (AbsolutePage como en un
    ''' Recordset). Con QuitarRepetidos, una fila cuyo valor de ColumnaId ya salió no se cuenta.
    ''' </summary>
    <Serializable()> Public Class cSelectPaginacionManual_
        Inherits cSelect_

        Protected pPageSize As Integer = 0
        Protected pQuitarRepetidos As Boolean
        Protected pColumnaId As String

        Protected Sub New()
        End Sub
        Public Sub New(ByVal aBD As cbasedatos, ByVal SQL As String, ByVal QuitarRepetidos As Boolean, ByVal ColumnaId As String, Optional ByVal TimeOut As Integer = -1)
            pQuitarRepetidos = QuitarRepetidos
            pColumnaId = ColumnaId
            Open_(aBD, SQL, TimeOut)
        End Sub

        Protected Overrides Sub Cargar(ByVal aResultados As DataSet)
            MyBase.Cargar(aResultados)
            If Not pQuitarRepetidos OrElse Not ExisteCampo(pColumnaId) Then Return
            Dim col As Integer = IndiceColumna(pColumnaId)
            Dim Vistos As New HashSet(Of String)
            Dim Quitar As New List(Of DataRow)
            For Each Fila As DataRow In pTabla.Rows
                If Not Fila.IsNull(col) AndAlso Not Vistos.Add(Fila(col).ToString) Then Quitar.Add(Fila)
            Next
            For Each Fila As DataRow In Quitar
                pTabla.Rows.Remove(Fila)
            Next
        End Sub

        ''' <summary>Filas por página (0: todas en una página).</summary>
        Public Overridable Property PageSize As Integer
            Get
                Return pPageSize
            End Get
            Set(ByVal value As Integer)
                pPageSize = Math.Max(value, 0)
            End Set
        End Property
        Public Overridable ReadOnly Property PageCount As Integer
            Get
                If pPageSize <= 0 Then Return If(Count > 0, 1, 0)
                Return CInt(Math.Ceiling(Count / pPageSize))
            End Get
        End Property
        ''' <summary>Página (desde 1) de la fila actual; al asignarla se va a su primera fila.</summary>
        Public Overridable Property AbsolutePage As Integer
            Get
                If EOF Then Return -1
                If pPageSize <= 0 Then Return 1
                Return (pPos \ pPageSize) + 1
            End Get
            Set(ByVal value As Integer)
                If pPageSize <= 0 OrElse value < 1 Then
                    pPos = 0
                Else
                    pPos = Math.Min((value - 1) * pPageSize, Count)
                End If
            End Set
        End Property
    End Class
End Namespace
