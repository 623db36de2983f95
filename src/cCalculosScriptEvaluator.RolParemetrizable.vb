' Builds a keyed list of contract entries, each a contract string with an integer weight, which a
' script returns as its result. Every add overload funnels into add(String, Integer), which skips
' empty keys and replaces any existing entry with the same key, so the last weight written for a
' contract wins. Lookups go through contains and getValue, and _____datos hands out the live
' Collection.
Imports _Comunes

Public Class cCalculoScriptEvaluator_RolParemetrizable
    Inherits cCalculoScriptEvaluator
    Protected pIdUltimaRespuesta As Integer = 0

    Public Sub New(ByVal aCom As cComunArea, ByVal aForm As cCatalogFormulario, ByVal aProcess As cProceso)
        MyBase.New(aCom, aForm, aProcess)
        pResult = New cCalcResultadoScript_RolParemetrizable
    End Sub

End Class

Public Class cCalcResultadoScript_RolParemetrizable
    Inherits cCalcResultadoScript
    Protected pListaDatos As New Collection

    Public ReadOnly Property count As Integer
        Get
            Return pListaDatos.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns the Boolean from Collection.Contains widened to Integer, so a hit reads as nonzero
    ''' and getValue can test it directly.
    ''' </summary>
    Public Function contains(ByVal Contrato As String) As Integer
        Return pListaDatos.Contains(Contrato)
    End Function

    Public Function contains(ByVal Contrato As Integer) As Integer
        Return pListaDatos.Contains(Contrato.ToString)
    End Function

    Public Function getValue(ByVal Contrato As String) As CCalcListDatosItem
        If contains(Contrato) Then Return pListaDatos(Contrato.ToString) Else Return Nothing
    End Function

    Public Function getValue(ByVal Contrato As Integer) As CCalcListDatosItem
        If contains(Contrato) Then Return pListaDatos(Contrato.ToString) Else Return Nothing
    End Function

    Public ReadOnly Property _____datos As Microsoft.VisualBasic.Collection
        Get
            Return pListaDatos
        End Get
    End Property

    Public Sub add(ByVal contrato As String, ByVal peso As Integer)
        If (Not cUtilCadena.IsNull(contrato)) Then
            ' Removing first avoids the error Collection.Add raises for a duplicate key; the new
            ' item is added at the end.
            If (pListaDatos.Contains(contrato)) Then pListaDatos.Remove(contrato)
            Dim lItem As New CCalcListDatosItem
            lItem.contrato = contrato
            lItem.peso = peso
            pListaDatos.Add(lItem, contrato)
        End If
    End Sub

    Public Sub add(ByVal obj As Object)
        ' Only numeric values get through, converted to Integer, so a non-numeric object such as
        ' "ABC" is ignored.
        If obj IsNot Nothing AndAlso obj IsNot DBNull.Value AndAlso IsNumeric(obj) Then add(CType(obj, Integer))
    End Sub

    Public Sub add(ByVal obj1 As Object, ByVal obj2 As Object)
        ' A missing weight becomes 0; for example, add("12", DBNull.Value) passes through
        ' add(Object, Integer) and add(Integer, Integer) to store key "12" with weight 0.
        If obj2 Is Nothing Then obj2 = 0
        If obj2 Is DBNull.Value Then obj2 = 0
        If IsNumeric(obj2) Then obj2 = CInt(obj2)
        add(obj1, CInt(obj2))
    End Sub

    Public Sub add(ByVal obj1 As Object, ByVal Peso As Integer)
        If obj1 IsNot Nothing AndAlso obj1 IsNot DBNull.Value AndAlso IsNumeric(obj1) Then add(CType(obj1, Integer), Peso)
    End Sub

    Public Sub add(ByVal contrato As Integer, ByVal peso As Integer)
        add(contrato.ToString, peso)
    End Sub

    Public Sub add(ByVal contrato As String)
        add(contrato, 1)
    End Sub

    Public Sub add(ByVal contrato As Integer)
        add(contrato.ToString, 1)
    End Sub

    Public Sub add(ByVal Result As cCalcBdResult)
        If (Result IsNot Nothing) Then
            add(Result.___DataTable)
        End If
    End Sub
    ''' <summary>
    ''' agrega todas las columnas
    ''' </summary>
    ''' <param name="DTResult"></param>
    Public Sub add(ByVal DTResult As DataTable)
        If (DTResult IsNot Nothing) Then
            For Each lRow As DataRow In DTResult.Rows
                Dim lKey As String = lRow(0).ToString
                Dim lPeso As Integer = 1
                ' The first column gives the key and a numeric second column gives the weight; a
                ' row ("7", "x") or a one-column table yields weight 1.
                If DTResult.Columns.Count > 1 AndAlso IsNumeric(lRow(1)) Then lPeso = CInt(lRow(1))
                add(lKey, lPeso)
            Next
        End If
    End Sub

    Public Class CCalcListDatosItem
        Public contrato As String
        Public peso As Integer
    End Class
End Class
