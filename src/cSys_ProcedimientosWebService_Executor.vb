' Runs a loaded web-service procedure with caller-supplied parameters and exposes its result in a
' form ready for serialization. Execute sends PlanScript entries to catalog script evaluation and
' every other type to a stored-procedure call. Both paths assign their output to Result, whose
' setter turns selects, datasets and tables into lists of column-name dictionaries. MensajeError
' is reset on each Execute and holds the last failure text.
Imports _Comunes


Public Class cSys_ProcedimientosWebService_Executor
    Inherits cClaseBaseConCCom

#Region "Propiedades"
    Public MensajeError As String = String.Empty
    Public Procedimiento As cSys_ProcedimientosWebService = Nothing
    Protected pResult As Object
#End Region

#Region "Parametros"
    ''' <summary>
    ''' Callers fill this before Execute. The stored-procedure path and the JScript path pass it on,
    ''' while the SQL script path does not use it.
    ''' </summary>
    Protected pParametros As New Dictionary(Of String, Object)

    Public ReadOnly Property Parametros() As Dictionary(Of String, Object)
        Get
            Return pParametros
        End Get
    End Property
#End Region

    Public Sub New(aCom As cComunArea)
        MyBase.New(aCom)
    End Sub

#Region "Ejecucion"
    ''' <summary>
    ''' Requires Procedimiento to be set first. Exceptions are caught here and in each path, so the
    ''' caller sees False plus MensajeError and never a thrown error.
    ''' </summary>
    Public Function Execute() As Boolean
        Try
            MensajeError = String.Empty
            If (Procedimiento Is Nothing) Then
                MensajeError = "¬No existe"
                Return False
            End If

            Select Case Procedimiento.tipo
                Case cSys_ProcedimientosWebService.eTipoPocedimientoWebService.PlanScript
                    Return Me.pExecute_Procedimiento_PlanScript()
                Case Else
                    Return Me.pExecute_Procedimiento_BaseDatos()
            End Select

        Catch ex As Exception
            MensajeError = ex.Message
            TrataError(ex, "Execute")
            Return False
        End Try
    End Function
    Protected Function pExecute_Procedimiento_BaseDatos() As Boolean
        Try
            Dim aSel As cSelect_ = BaseDatos.EjecutarPA(Procedimiento.Nombre, pParametros, CDebugItem.eTipoCodigo.Procedimiento, DbgInfo("pExecute_Procedimiento_BaseDatos"))
            ' Result is assigned before Close, so the setter turns the rows into dictionaries
            ' while the select is still open.
            Result = aSel
            aSel.Close()
            Return True
        Catch ex As Exception
            MensajeError = ex.Message
            TrataError(ex, "pExecute_Procedimiento_BaseDatos:" + Procedimiento.AliasPro)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads the catalog script named by Procedimiento.Nombre and decides between JScript and SQL
    ''' from the script text. A JScript run that returns no result object leaves Result as Nothing.
    ''' </summary>
    Protected Function pExecute_Procedimiento_PlanScript() As Boolean
        Try

            Dim Ppro As New cCatalogPro(MiCom, Procedimiento.Nombre)
            If (cCalculo.StrScript2TipoCalculo(Ppro.script) = cCalculo.eTipoMotorCalculo.Script_JScript) Then
                '--- JScript
                Dim Proceso As New cCalculoScriptEvaluator_ScriptGenericoConParametros(MiCom, Parametros)
                Dim Script As String = String.Empty
                Dim Resultado As cCalcResultadoScript_ScriptGenericoConParametros = Proceso.EvaluaScript(Ppro.script, Script)
                If (Resultado Is Nothing) Then
                    Result = Nothing
                Else
                    Result = Resultado.output
                End If

            Else
                'SQL
                Dim ScriptSustituido As String = cUtilSustituirVariables.SustituirVariables_Perfil(MiCom, Ppro.script)
                ' The SQL path runs the script after profile variable substitution and converts
                ' its rows through the Result setter before closing.
                Dim aSel As New cSelect_(BaseDatos, ScriptSustituido)
                Result = aSel
                aSel.Close()
            End If


            Return True
        Catch ex As Exception
            MensajeError = ex.Message
            TrataError(ex, "pExecute_Procedimiento_PlanScript:" + Procedimiento.AliasPro)
            Return False
        End Try
    End Function
#End Region


#Region "Format resultados"
    ''' <summary>
    ''' The getter returns the converted value. Selects, DataSets, DataTables and cCalcBdResult
    ''' tables become lists, and any other value is stored unchanged.
    ''' </summary>
    Public Property Result() As Object
        Get
            Return pResult
        End Get
        Set(value As Object)

            If (TypeOf (value) Is cSelect_) Then
                pResult = TratamientoResultado(DirectCast(value, cSelect_))
                Return
            End If

            If (TypeOf (value) Is DataSet) Then
                pResult = TratamientoResultado(DirectCast(value, DataSet))
                Return
            End If
            If (TypeOf (value) Is DataTable) Then
                pResult = TratamientoResultado(DirectCast(value, DataTable))
                Return
            End If

            If (TypeOf (value) Is cCalcBdResult) Then
                pResult = TratamientoResultado(DirectCast(value, cCalcBdResult).___DataTable)
                Return
            End If

            pResult = value

        End Set
    End Property

    ''' <summary>
    ''' Gives Nothing for a missing or empty table. Otherwise each row becomes one dictionary keyed
    ''' by column name. For example, two rows with columns ID and NOMBRE give a list of two
    ''' dictionaries, each with those two keys.
    ''' </summary>
    Protected Function TratamientoResultado(Dt As DataTable) As Object
        If (Dt Is Nothing) Then Return Nothing
        If (Dt.Rows.Count <= 0) Then Return Nothing

        Dim aList As New List(Of Dictionary(Of String, Object))
        For Each Dr As DataRow In Dt.Rows
            Dim Fila As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
            aList.Add(Fila)
            For Each DrColumn As DataColumn In Dt.Columns
                Fila.Add(DrColumn.ColumnName, Dr(DrColumn))
            Next
        Next

        Return aList

    End Function
    Protected Function TratamientoResultado(Ds As DataSet) As Object
        If (Ds Is Nothing) Then Return Nothing
        ' A single table is unwrapped to a flat list. Several tables give a list of lists, where
        ' an empty table adds a Nothing entry, and a DataSet with no tables gives an empty list.
        If (Ds.Tables.Count = 1) Then Return TratamientoResultado(Ds.Tables(0))

        Dim aList As New List(Of List(Of Dictionary(Of String, Object)))

        For Each Dt As DataTable In Ds.Tables
            aList.Add(TratamientoResultado(Dt))
        Next

        Return aList

    End Function
    Protected Function TratamientoResultado(Sel As cSelect_) As Object
        If (Sel Is Nothing) Then Return Nothing
        Return TratamientoResultado(Sel.DataTables)
    End Function
    Protected Function TratamientoResultado(Sel As cSelectDataset_) As Object
        If (Sel Is Nothing) Then Return Nothing
        Return TratamientoResultado(Sel.Dataset)
    End Function

#End Region


End Class
