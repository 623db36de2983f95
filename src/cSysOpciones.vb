' Keeps a per-instance cache of cSysOpcion objects keyed by their uppercased key. GetOpcion fills
' it on a miss or on request; SetOpcion changes only the cached object, and Save writes every
' cached value back through cSysOpcion.UpdateXClave, so SetOpcion must be followed by Save to
' persist. GetTodasLasOpciones replaces the cache with the whole table, and Aniadir_Opcion inserts
' a new key row without touching the cache.
Imports _Comunes

<Serializable()> Public Class cSysOpciones
    Inherits cClaseBaseConBd
    ''' <summary>
    ''' A VisualBasic Collection, whose string keys are compared without regard to case.
    ''' </summary>
    Protected pOpcionesLeidas As New Microsoft.VisualBasic.Collection

    Public Sub New(ByVal BD As cBaseDatos)
        MyBase.New(BD)
    End Sub

    Public Function GetOpcion(ByVal Opcion As String, Optional ByVal ForzarRefresco As Boolean = False) As cSysOpcion
        Try
            If Opcion Is Nothing Then Return Nothing
            Opcion = Opcion.Trim.ToUpper
            Dim res As cSysOpcion
            If ForzarRefresco Or Not pOpcionesLeidas.Contains(Opcion) Then
                res = cSysOpcion.LoadXClave(BaseDatos, Opcion)
                If pOpcionesLeidas.Contains(Opcion) Then pOpcionesLeidas.Remove(Opcion)
                ' When the option does not exist, res is Nothing, reading res.Clave throws, and
                ' the Catch returns Nothing; nothing is cached, so every later call queries again.
                pOpcionesLeidas.Add(res, res.Clave)
                Return res
            Else
                ' Returns the same cached instance each time, so a change made through SetOpcion
                ' is seen by every later caller.
                res = CType(pOpcionesLeidas(Opcion), cSysOpcion)
            End If
            Return res
        Catch ex As Exception
            'no hay opción
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' False when the option does not exist; the new value stays in memory until Save.
    ''' </summary>
    Public Function SetOpcion(ByVal Opcion As String, ByVal valor As String) As Boolean
        Dim Tmp As cSysOpcion = GetOpcion(Opcion)
        If Tmp Is Nothing Then Return False
        Tmp.Valor = valor
        Return True
    End Function
    Public Function GetOpcionValue(ByVal Opcion As String, Optional ByVal ForzarRefresco As Boolean = False) As String
        Dim Tmp As cSysOpcion = Me.GetOpcion(Opcion, ForzarRefresco)
        ' A missing option, or a failed load, gives an empty string.
        If Tmp Is Nothing Then
            Return ""
        Else
            Return Tmp.Valor
        End If

    End Function
    Public Function GetTodasLasOpciones() As Microsoft.VisualBasic.Collection
        ' Replacing the cache drops any values changed by SetOpcion that were not yet saved.
        pOpcionesLeidas = New Microsoft.VisualBasic.Collection
        Dim Sel As cSelect_ = BaseDatos.Select_AllRows("OPCIONES", -1, "CLAVE", -1, CDebugItem.eTipoCodigo.BaseDatos_SELECT, cClaseBase.pAuxNombreClase(Me) & "|GetTodasLasOpciones")
        While Not Sel.EOF
            Dim Tmp As cSysOpcion
            Tmp = cSysOpcion.LoadXRow(Sel)
            ' Keys that are equal after normalisation keep only the first row read.
            If Not pOpcionesLeidas.Contains(Tmp.Clave) Then pOpcionesLeidas.Add(Tmp, Tmp.Clave)
            Sel.MoveNext()
        End While
        Return pOpcionesLeidas
    End Function
    Public Function Save() As Boolean
        ' Every cached option is written, changed or not; an update error is thrown to the caller.
        For Each Opc As cSysOpcion In pOpcionesLeidas
            cSysOpcion.UpdateXClave(BaseDatos, Opc.Clave, Opc.Valor)
        Next
        Return True
    End Function
    Public Function Aniadir_Opcion(ByVal NuevaClaveDeOpcion As String) As Boolean
        Try

            If NuevaClaveDeOpcion Is Nothing Then Return False
            NuevaClaveDeOpcion = NuevaClaveDeOpcion.ToUpper.Trim

            'PASO 1: Compruebo que la opción no esté definida.
            Dim cQr As cQueryGen = BaseDatos.NewQueryGenerator
            cQr.Table = "OPCIONES"
            Dim p As cQueryGen.cParam
            p = New cQueryGen.cParam("ACLAVE", NuevaClaveDeOpcion)
            cQr.Parameters.Add(p)
            cQr.Columnas.Add(New cQueryGen.cExp("COUNT(*)", "A"))
            cQr.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("CLAVE"), cQueryGen.eTipoCond.Igual, New cQueryGen.cExpParameter(p)))
            cQr.DbgTipo = CDebugItem.eTipoCodigo.BaseDatos_SELECT
            cQr.DbgInfo = DbgInfo("Aniadir_Opcion", NuevaClaveDeOpcion)
            Dim Sel As cSelect_ = cQr.Build_And_Execute_Select
            ' Inserts only when no row has this key, writing just the CLAVE column after CadenaSQL
            ' with a length of 30; an existing key returns False.
            If Sel.CampoNum("A", 0) <= 0 Then
                Dim cQrIns As cQueryGen = BaseDatos.NewQueryGenerator
                cQrIns.TipoOperacion = cQueryGen.eTipoOperacion.INSERT
                cQrIns.Table = "OPCIONES"
                cQrIns.Values.Add(New cQueryGen.cParam2Insert("PCLAVE", cUtilCadena.CadenaSQL(NuevaClaveDeOpcion, 30), cQueryGen.eTipoDato.Text_cadenas, "CLAVE"))
                cQrIns.Build_And_Execute_Insert()
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            ' Errors are reported through TrataError instead of being thrown.
            TrataError(ex.Message, "", "", False)
        End Try

    End Function

End Class
