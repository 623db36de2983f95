' These classes are serializable properties that store per-field settings of a form designer.
' cPropiedad_CalculoCampo gives its calculation text and event type to cSQLDesigner helpers, which
' fill a query generator, then runs an insert, update or delete. cPropiedad_Subtipo and
' cPropiedad_Subtipo1 build an UPDATE on the form designer catalog table themselves, writing the
' SUBTIPO or SUBTIPO1 column of the rows that match the form name and field column. Every
' persistence method accepts only a cCatalogProcesoCampo context and returns False for anything
' else. On an exception it reports through the context's TrataError and returns False instead of
' rethrowing.
Imports _Comunes

<System.Serializable()> _
Public Class cPropiedad_CalculoCampo
    Inherits cPropiedad_Calculo


    Sub New(ByVal aProp As String)
        MyBase.New(aProp)
    End Sub
    ''' <summary>
    ''' SetXDefecto runs before the explicit assignments, so whatever it sets for title,
    ''' description, event type or help text is then overwritten by the arguments.
    ''' </summary>
    Shared Function CrearPAXDefecto(ByVal aNombre As String, ByVal aTipoEvento As cFormularioEventoCampo.eTipoEventoCampo, ByVal aTitulo As String, ByVal aDescripcion As String, ByVal aMsjAyuda As String) As cPropiedad_CalculoCampo
        Dim lProp As New cPropiedad_CalculoCampo(aNombre)
        lProp.SetXDefecto()

        lProp.Titulo = aTitulo
        lProp.Descripcion = aDescripcion
        lProp.TipoEvento = aTipoEvento

        lProp.MsjAyuda = aMsjAyuda
        Return lProp
    End Function

    ''' <summary>
    ''' Same as the five-argument factory, with String.Empty as the help message.
    ''' </summary>
    Shared Function CrearPAXDefecto(ByVal aNombre As String, ByVal aTipoEvento As cFormularioEventoCampo.eTipoEventoCampo, ByVal aTitulo As String, ByVal aDescripcion As String) As cPropiedad_CalculoCampo
        Return CrearPAXDefecto(aNombre, aTipoEvento, aTitulo, aDescripcion, String.Empty)
    End Function
    ''' <summary>
    ''' A fresh instance with the same name goes to the base pClonar, and whatever that returns is
    ''' the clone.
    ''' </summary>
    Public Overrides Function Clonar() As cPropiedad
        Dim lprop As New cPropiedad_CalculoCampo(Me.Nombre)
        Return MyBase.pClonar(lprop)
    End Function

    ''' <summary>
    ''' Unlike cPropiedad_Subtipo, Save does not route to Update here; it defers entirely to the
    ''' base behaviour.
    ''' </summary>
    Public Overrides Function Save(O As Object) As Boolean
        Return MyBase.Save(O)
    End Function
    Public Overrides Function Update(O As Object) As Boolean
        ' Any context other than a field catalog yields False before a query generator is created
        ' or the database is touched.
        If Not TypeOf (O) Is cCatalogProcesoCampo Then Return False

        Dim lCText As cCatalogProcesoCampo = O
        Try
            Dim lq As cQueryGen = lCText.BaseDatos.NewQueryGenerator
            ' Update, Delete and Insert all lowercase the column name before handing it over, so
            ' all three address the same key; for example 'Importe' is sent as 'importe'.
            cSQLDesigner.UpdateCalculo(lCText.MiCom, lq, Me.CatalogFormularioDesigner, lCText.ColumnName.ToLower, Me.CalculoCompleto, Me.TipoEvento)
            lq.DbgTipo = cDebugItem.eTipoCodigo.NEWOptionSave
            ' The debug text records the column, property name and value, e.g.
            ' "...UpdateCalc_Campo(Importe,Nombre=Valor)"; it does not affect the SQL.
            lq.DbgInfo = "cPropiedadesAvanzadas_Para_Formulario|UpdateCalc_Campo(" & lCText.ColumnName & "," & Me.Nombre & "=" & Me.Valor & ")"
            lq.Build_And_Execute_Update()

            Return True
        Catch ex As Exception
            lCText.TrataError(ex.Message, "UpdateCalc_Campo", "", False)
            Return False
        End Try
    End Function

    Public Overrides Function Delete(O As Object) As Boolean
        If Not TypeOf (O) Is cCatalogProcesoCampo Then Return False

        Dim lCText As cCatalogProcesoCampo = O
        Try
            Dim lq As cQueryGen = lCText.BaseDatos.NewQueryGenerator
            ' Delete passes no calculation text, so the row is identified only by designer,
            ' lowercased column and event type.
            cSQLDesigner.DeleteCalculo(lCText.MiCom, lq, Me.CatalogFormularioDesigner, lCText.ColumnName.ToLower, Me.TipoEvento)
            lq.DbgTipo = cDebugItem.eTipoCodigo.NEWOptionSave
            lq.DbgInfo = "cPropiedadesAvanzadas_Para_Formulario|DeleteCalc_Campo(" & lCText.ColumnName & "," & Me.Nombre & "=" & Me.Valor & ")"
            lq.Build_And_Execute_Delete()
            Return True
        Catch ex As Exception
            lCText.TrataError(ex.Message, "DeleteCol_Campo", "", False)
            Return False
        End Try
    End Function

    Public Overrides Function Insert(O As Object) As Boolean
        If Not TypeOf (O) Is cCatalogProcesoCampo Then Return False

        Dim lCText As cCatalogProcesoCampo = O
        Try
            Dim lq As cQueryGen = lCText.BaseDatos.NewQueryGenerator
            cSQLDesigner.InsertCalculo(lCText.MiCom, lq, Me.CatalogFormularioDesigner, lCText.ColumnName.ToLower, Me.CalculoCompleto, Me.TipoEvento)
            lq.DbgTipo = cDebugItem.eTipoCodigo.NEWOptionSave
            lq.DbgInfo = "cPropiedadesAvanzadas_Para_Formulario|InsertCalc_Campo(" & lCText.ColumnName & "," & Me.Nombre & "=" & Me.Valor & ")"
            lq.Build_And_Execute_Insert()

            Return True
        Catch ex As Exception
            lCText.TrataError(ex.Message, "InsertCalc_Campo", "", False)
            Return False
        End Try

    End Function
End Class


<System.Serializable()> _
Public Class cPropiedad_Subtipo
    Inherits cPropiedad

    ''' <summary>
    ''' Column of the designer catalog that receives the field's SubTipo value.
    ''' </summary>
    Private Const NBCol As String = "SUBTIPO"

    Sub New(ByVal aProp As String)
        MyBase.New(aProp)
        Me.TipoGuardado = cPropiedad.eTipoGuardado.Subtipo
    End Sub
    Sub New(ByVal aProp As String, ByVal aValue As String, ByVal APosition As String)
        MyBase.New(aProp)
        Me.ValorXDefecto = aValue
        Me.TipoGuardado = cPropiedad.eTipoGuardado.Subtipo
    End Sub
    ''' <summary>
    ''' TipoGuardado is copied onto the clone, because the one-argument constructor always resets it
    ''' to Subtipo.
    ''' </summary>
    Public Overrides Function Clonar() As cPropiedad
        Dim lprop As New cPropiedad_Subtipo(Me.Nombre)
        lprop.TipoGuardado = Me.TipoGuardado
        Return MyBase.pClonar(lprop)
    End Function

    Public Overrides Function Save(O As Object) As Boolean
        ' Save always writes, whatever the modification state; cPropiedad_Subtipo1 only writes
        ' when the property is Modificado.
        Return Update(O)
    End Function
    Public Overrides Function Update(O As Object) As Boolean
        If Not TypeOf (O) Is cCatalogProcesoCampo Then Return False
        Dim lCText As cCatalogProcesoCampo = O

        Try
            Dim lQ As cQueryGen = lCText.BaseDatos.NewQueryGenerator()
            lQ.Table = lCText.MiCom.DataModel.CATALOGFORMULARIODESIGNER
            ' Form name and column name are bound only for the WHERE clause; the value written
            ' comes from the context's SubTipo, sent as text into column SUBTIPO.
            Dim lp As New cQueryGen.cParam("pForm", lCText.MiFormulario.Nombre, cQueryGen.eTipoDato.Texto)
            Dim lpC As New cQueryGen.cParam("pCampo", lCText.ColumnName, cQueryGen.eTipoDato.Texto)
            Dim lpInsert As New cQueryGen.cParam2Insert("pSubTipo", lCText.SubTipo, cQueryGen.eTipoDato.Texto, NBCol)

            lQ.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Update
            lQ.Values.Add(lpInsert)
            lQ.Parameters.Add(lp)
            lQ.Parameters.Add(lpC)
            ' Both conditions must match: NOMBRE equals the form name and CAMPO equals the column
            ' name. ColumnName is used here as is, not lowercased as in cPropiedad_CalculoCampo.
            lQ.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("NOMBRE"), cQueryGen.eTipoCond.Igual, New cQueryGen.cExpParameter(lp)))
            lQ.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("CAMPO"), cQueryGen.eTipoCond.Igual, New cQueryGen.cExpParameter(lpC)))

            lQ.Build_And_Execute_Update()

            Return True
        Catch ex As Exception
            lCText.TrataError(ex.Message, "UPDATE_SubTipo", "", False)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' This factory marks the property as default by setting XDefecto directly rather than calling
    ''' SetXDefecto. ValoresParaCombo is replaced only when a list is supplied, and Refrescar
    ''' becomes FuerzaRefresco.
    ''' </summary>
    Public Shared Function CrearPAXDefecto(ByVal aGrupo As String, ByVal aNombre As String, ByVal aDefaultValue As String, ByVal aTipoValor As eTipoValor, ByVal aValorModificable As Boolean, ByVal aTitulo As String, ByVal aDescripcion As String, Optional ByVal aListaDeValores As SortedList(Of String, String) = Nothing, Optional Refrescar As Boolean = False) As cPropiedad_Subtipo

        Dim lProp As New cPropiedad_Subtipo(aNombre)
        lProp.Grupo = aGrupo

        lProp.XDefecto = True

        lProp.Titulo = aTitulo
        lProp.Descripcion = aDescripcion
        lProp.ValorXDefecto = aDefaultValue
        lProp.TipoValor = aTipoValor
        lProp.ModificableXDisenio = aValorModificable
        lProp.TipoGuardado = cPropiedad.eTipoGuardado.Subtipo
        If aListaDeValores IsNot Nothing Then lProp.ValoresParaCombo = aListaDeValores

        lProp.FuerzaRefresco = Refrescar

        Return lProp
    End Function
End Class

<System.Serializable()> _
Public Class cPropiedad_Subtipo1
    Inherits cPropiedad_Subtipo
    ''' <summary>
    ''' Hides the parent's constant so this class writes to SUBTIPO1.
    ''' </summary>
    Private Const NBcol As String = "SUBTIPO1"
    ''' <summary>
    ''' The base constructor sets TipoGuardado to Subtipo and this one keeps it, so Clonar and
    ''' CrearPAXDefecto assign Subtipo1 themselves afterwards.
    ''' </summary>
    Sub New(ByVal aProp As String)
        MyBase.New(aProp)
    End Sub
    Sub New(ByVal aProp As String, ByVal aValue As String, ByVal APosition As String)
        MyBase.New(aProp, aValue, APosition)
        Me.TipoGuardado = cPropiedad.eTipoGuardado.Subtipo1
    End Sub
    Public Overrides Function Clonar() As cPropiedad
        Dim lprop As New cPropiedad_Subtipo1(Me.Nombre)
        lprop.TipoGuardado = Me.TipoGuardado
        Return MyBase.pClonar(lprop)
    End Function

    Public Overrides Function Save(O As Object) As Boolean
        ' An unmodified property returns False without any query, so False from Save does not
        ' always mean a failure.
        If Me.Estado <> eEstadoModificacion.Modificado Then Return False
        Return Update(O)
    End Function

    Public Overrides Function Update(O As Object) As Boolean
        If Not TypeOf (O) Is cCatalogProcesoCampo Then Return False
        Dim lCText As cCatalogProcesoCampo = O

        Try
            Dim lQ As cQueryGen = lCText.BaseDatos.NewQueryGenerator()
            lQ.Table = lCText.MiCom.DataModel.CATALOGFORMULARIODESIGNER
            Dim lp As New cQueryGen.cParam("pForm", lCText.MiFormulario.Nombre, cQueryGen.eTipoDato.Texto)
            Dim lpC As New cQueryGen.cParam("pCampo", lCText.ColumnName, cQueryGen.eTipoDato.Texto)
            ' The context's Subtipo1 is sent as a numeric value into SUBTIPO1; the parameter keeps
            ' the name pSubTipo.
            Dim lpInsert As New cQueryGen.cParam2Insert("pSubTipo", lCText.Subtipo1, cQueryGen.eTipoDato.Numerico, NBcol)

            lQ.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Update
            lQ.Values.Add(lpInsert)
            lQ.Parameters.Add(lp)
            lQ.Parameters.Add(lpC)
            lQ.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("NOMBRE"), cQueryGen.eTipoCond.Igual, New cQueryGen.cExpParameter(lp)))
            lQ.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("CAMPO"), cQueryGen.eTipoCond.Igual, New cQueryGen.cExpParameter(lpC)))

            lQ.Build_And_Execute_Update()

            Return True
        Catch ex As Exception
            ' The error label is the same as in cPropiedad_Subtipo, so error reports read the same
            ' for both columns.
            lCText.TrataError(ex.Message, "UPDATE_SubTipo", "", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Shadows hides the base factory, so calling it through cPropiedad_Subtipo1 yields a
    ''' cPropiedad_Subtipo1 with TipoGuardado Subtipo1, even though the declared return type is the
    ''' base class.
    ''' </summary>
    Public Shared Shadows Function CrearPAXDefecto(ByVal aGrupo As String, ByVal aNombre As String, ByVal aDefaultValue As String, ByVal aTipoValor As eTipoValor, ByVal aValorModificable As Boolean, ByVal aTitulo As String, ByVal aDescripcion As String, Optional ByVal aListaDeValores As SortedList(Of String, String) = Nothing, Optional Refrescar As Boolean = False) As cPropiedad_Subtipo

        Dim lProp As New cPropiedad_Subtipo1(aNombre)
        lProp.Grupo = aGrupo

        lProp.XDefecto = True

        lProp.Titulo = aTitulo
        lProp.Descripcion = aDescripcion
        lProp.ValorXDefecto = aDefaultValue
        lProp.TipoValor = aTipoValor
        lProp.ModificableXDisenio = aValorModificable
        lProp.TipoGuardado = cPropiedad.eTipoGuardado.Subtipo1
        If aListaDeValores IsNot Nothing Then lProp.ValoresParaCombo = aListaDeValores

        lProp.FuerzaRefresco = Refrescar

        Return lProp
    End Function


End Class
