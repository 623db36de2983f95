' Describes one web-service procedure entry loaded from the SYS_PROCEDIMIENTOSWEBSERVICE table,
' looked up either by numeric id or by case-insensitive alias. Both lookups run a select and hand
' it to LoadXRow, which copies the first row into the fields.
Imports _Comunes


Public Class cSys_ProcedimientosWebService
    Inherits cClaseBaseConCCom


#Region "Propiedades"
    Protected pId As String = String.Empty
    Public Nombre As String = String.Empty
    Public AliasPro As String = String.Empty
    Public tipo As eTipoPocedimientoWebService
#End Region

    Public Sub New(aCom As cComunArea)
        MyBase.New(aCom)
    End Sub

    Public ReadOnly Property id() As String
        Get
            Return pId
        End Get
    End Property

#Region "Carga"
    ''' <summary>
    ''' A non-numeric id returns False without a query. For example "12" is converted with CInt and
    ''' matched against ID.
    ''' </summary>
    Public Function LoadXId(aId As String) As Boolean
        Try

            If (Not IsNumeric(aId)) Then Return False

            Dim Q As cQueryGen = NewQueryGen()
            Q.Table = "SYS_PROCEDIMIENTOSWEBSERVICE"
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("ID", cQueryGen.eTipoCond.IgualQue, Q.AddParam(New cQueryGen.cParam("PID", CInt(aId), cQueryGen.eTipoDato.Entero))))

            Return Me.LoadXRow(Q.Build_And_Execute_Select())

        Catch ex As Exception
            TrataError(ex, "LoadXId:" & aId)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Both sides are lowercased, so the alias "MiProc" matches a stored "MIPROC" or "miproc".
    ''' </summary>
    Public Function LoadXAlias(aAlias As String) As Boolean
        Try
            If (cUtilCadena.IsNull(aAlias)) Then Return False

            Dim Q As cQueryGen = NewQueryGen()
            Q.Table = "SYS_PROCEDIMIENTOSWEBSERVICE"
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("ALIAS"), cQueryGen.eTipoCond.IgualQue,
                                                                 Q.AddParam(New cQueryGen.cParam("PALIAS", aAlias.ToLower(), cQueryGen.eTipoDato.Texto)))
                                                                )

            Return Me.LoadXRow(Q.Build_And_Execute_Select())

        Catch ex As Exception
            TrataError(ex, "LoadXAlias:" & aAlias)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads only the current row. An empty select is reported through TrataError and returns
    ''' False. The alias is stored lowercased and trimmed. TIPO is read with a default of 0, which
    ''' maps to Procedimiento_BaseDeDatos.
    ''' </summary>
    Public Function LoadXRow(aSel As cSelect_) As Boolean
        Try
            If (aSel.EOF) Then
                TrataError("¬No existe", "LoadXRow")
                Return False
            End If

            pId = aSel.Campo("ID").ToString()
            Nombre = aSel.Campo("NOMBRE").ToString()
            AliasPro = aSel.Campo("ALIAS").ToString().ToLower().Trim()
            tipo = aSel.CampoNumSiExiste("TIPO", 0)
            Return True

        Catch ex As Exception
            TrataError(ex, "LoadXRow")
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' The executor checks only for PlanScript, so the other two values run through the same
    ''' database call.
    ''' </summary>
    Public Enum eTipoPocedimientoWebService
        Procedimiento_BaseDeDatos = 0
        Funcion_BaseDatos = 1
        PlanScript = 2
    End Enum


End Class
