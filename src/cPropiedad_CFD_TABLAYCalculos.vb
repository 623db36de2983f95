' Defines property types that write themselves to the database through the query generator.
' cPropiedad_CFD_TABLA puts its value into one column of a table row found by one or two id
' columns, and goes straight to an update for every name except two, which use the base save.
' cPropiedad_Calculo holds a script whose engine is read from, and written as, a leading marker
' comment. Its subclasses insert, update or delete that script through cSQLDesigner for a form, a
' design element or a block. Each subclass checks the owner's type first, returns False without
' touching the database when it does not match, and reports exceptions through the owner's
' TrataError.
Imports _Comunes
Imports _PWResources
Imports System.ComponentModel

Imports _Comunes.Constantes

''' <summary>
''' A property whose value lives in column NBColumna of table NBTabla. The row is the one where
''' NBColumnaId equals ValorColId and, when NBColumnaId2 is set, NBColumnaId2 also equals
''' ValorColId2. Clonar copies all six location fields.
''' </summary>
<System.Serializable()> _
Public Class cPropiedad_CFD_TABLA : Inherits cPropiedad

    Public NBTabla As String = String.Empty
    Public NBColumna As String = String.Empty
    Public NBColumnaId As String = String.Empty
    ''' <summary>
    ''' Optional second key column. Update adds the second equality condition only when
    ''' cUtilCadena.IsNotNull accepts this name.
    ''' </summary>
    Public NBColumnaId2 As String = String.Empty
    Public ValorColId As String = String.Empty
    Public ValorColId2 As String = String.Empty
    ''' <summary>
    ''' Marks the property as column-stored; the location fields keep their empty defaults until
    ''' they are set.
    ''' </summary>
    Sub New(ByVal aProp As String)
        MyBase.New(aProp)
        TipoGuardado = cPropiedad.eTipoGuardado.Columna
    End Sub
    ''' <summary>
    ''' Sets the location of a single-key row, so NBColumnaId2 and ValorColId2 stay empty and Update
    ''' filters on one column. Unlike the one-argument constructor, this one does not set
    ''' TipoGuardado itself.
    ''' </summary>
    Sub New(ByVal aProp As String, ByVal aValue As String, ByVal ATable As String, ByVal aColumn As String, _
            ByVal aColumnId As String, ByVal aValorId As String)
        MyBase.New(aProp)
        Me.ValorXDefecto = aValue
        NBTabla = ATable
        NBColumna = aColumn
        NBColumnaId = aColumnId
        ValorColId = aValorId

    End Sub
    ''' <summary>
    ''' Builds a designer default with column storage. ValoresParaCombo is replaced only when a list
    ''' is passed, and Refrescar maps to FuerzaRefresco. The table location fields are not set here.
    ''' </summary>
    Public Shared Function CrearPAXDefecto(ByVal aGrupo As String, ByVal aNombre As String, ByVal aDefaultValue As String, _
                                            ByVal aTipoValor As eTipoValor, ByVal aValorModificable As Boolean, _
                                            ByVal aTitulo As String, ByVal aDescripcion As String, _
                                            Optional ByVal aListaDeValores As SortedList(Of String, String) = Nothing, _
                                            Optional ByVal Refrescar As Boolean = False) As cPropiedad_CFD_TABLA
        Dim mP As New cPropiedad_CFD_TABLA(aNombre)
        mP.Grupo = aGrupo
        mP.XDefecto = True
        mP.Titulo = aTitulo
        mP.Descripcion = aDescripcion
        mP.ValorXDefecto = aDefaultValue
        mP.TipoValor = aTipoValor
        mP.ModificableXDisenio = aValorModificable
        mP.TipoGuardado = eTipoGuardado.Columna
        If Not aListaDeValores Is Nothing Then
            mP.ValoresParaCombo = aListaDeValores
        End If
        mP.FuerzaRefresco = Refrescar
        Return mP
    End Function
    Public Overrides Function Clonar() As cPropiedad
        Dim nP As New cPropiedad_CFD_TABLA(Nombre)
        nP.NBColumna = NBColumna
        nP.NBColumnaId = NBColumnaId
        nP.NBColumnaId2 = NBColumnaId2
        nP.NBTabla = NBTabla
        nP.ValorColId = ValorColId
        nP.ValorColId2 = ValorColId2
        ' pclonar copies the inherited state onto the new instance and returns it.
        Return pclonar(nP)
    End Function
    ''' <summary>
    ''' The name is compared upper-cased, so cfdt_validador also takes the base path. Any other name
    ''' is written only as an update of an existing row, and no insert is attempted here.
    ''' </summary>
    Public Overrides Function Save(O As Object) As Boolean
        Select Case Nombre.ToUpper
            Case "CFDT_VALIDADOR", "CFDT_CONDICIONAL"
                Return MyBase.Save(O)
            Case Else

                Return Update(O)
        End Select
    End Function
    Public Overrides Function Update(O As Object) As Boolean
        ' Cuando llega, usa el campo de la fila actual del FORMTAB  UAD_BASICA(UAD_ID) en la Prop UAD_ID para 
        '  el id de la UAD, y la columna de Talonario CFDT_CONDICIONAL Prop NBColumna.
        ' Si NBColumna tuviese UAD_ID2 también debería usar la fila y prop para el Id2, y tambien tendríamos que tener cuidado con xml.
        Try
            Dim mSt As cQueryGen = O.BaseDatos.NewQueryGenerator
            Dim p1 As New cQueryGen.cParam("pId", ValorColId, cQueryGen.eTipoDato.Text)
            ' Valor is bound as text parameter pVal and assigned to column NBColumna. The id is
            ' bound as parameter pId, not concatenated into the statement.
            Dim cInsert As New cQueryGen.cParam2Insert("pVal", Valor, cQueryGen.eTipoDato.Text, NBColumna)

            mSt.TipoOperacion = cQueryGen.eTipoOperacion.Update
            mSt.Table = NBTabla
            mSt.Parameters.Add(p1)
            mSt.Values.Add(cInsert)
            ' Worked case: NBTabla T, NBColumna C, NBColumnaId ID and ValorColId 7 give an update
            ' of T that sets C to Valor where ID equals 7. With NBColumnaId2 ID2 and ValorColId2
            ' 3, the AND adds the condition ID2 equals 3.
            mSt.WhereCondition.Booleancond = cQueryGen.eBooleanCond.AND
            mSt.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol(NBColumnaId), cQueryGen.eTipoCond.Equal, New cQueryGen.cExpParameter(p1)))

            If cUtilCadena.IsNotNull(NBColumnaId2) Then
                Dim p2 As New cQueryGen.cParam("pId2", ValorColId2, cQueryGen.eTipoDato.Text)
                mSt.Parameters.Add(p2)
                mSt.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol(NBColumnaId2), cQueryGen.eTipoCond.Equal, New cQueryGen.cExpParameter(p2)))
            End If
            ' Only the debug label differs here: form tabs are named by Titulo and other owners by
            ' Nombre, both read late-bound from O.
            If Not TypeOf (O) Is cCatalogFormularioTab Then
                mSt.DbgTipo = CDebugItem.eTipoCodigo.CodigoNecesario ' cambiado 18/03/2014
                mSt.DbgInfo = "cPropiedades_CFD|Update(" & O.Nombre & "," & Nombre & "=" & Valor & ")"
            Else
                mSt.DbgTipo = CDebugItem.eTipoCodigo.CodigoNecesario ' cambiado 18/03/2014
                mSt.DbgInfo = "cPropiedades_CFD|Update(" & O.Titulo & "," & Nombre & "=" & Valor & ")"

            End If

            mSt.Build_And_Execute_Update()
            Return True

        Catch ex As Exception
            ' Failures are reported through the owner's TrataError with the tag Update_CFD and
            ' become False instead of propagating.
            O.TrataError(ex.Message, "Update_CFD")
            Return False
        End Try
    End Function
End Class
''' <summary>
''' A property holding a calculation script tied to a form event. TipoEvento chooses the event and
''' TipoCalculo chooses the script engine, which defaults to SQL. Subclasses decide which owner
''' object and designer key the script is stored under.
''' </summary>
<System.Serializable()> _
Public Class cPropiedad_Calculo : Inherits cPropiedad
    ''' <summary>
    ''' Name of the form designer the calculation is registered under. The ED and TAB subclasses
    ''' pass it to cSQLDesigner, while the form subclass uses the form's own Nombre instead.
    ''' </summary>
    Public CatalogFormularioDesigner As String = String.Empty
    Public TipoEvento As cFormularioEventoCampo.eTipoEventoCampo = cFormularioEventoCampo.eTipoEventoCampo.Calculo
    Public TipoCalculo As cCalculo.eTipoMotorCalculo = cCalculo.eTipoMotorCalculo.Script_SQL
    Public MsjAyuda As String = String.Empty
    Sub New(ByVal aProp As String)
        MyBase.New(aProp)
    End Sub
    Sub New(ByVal aProp As String, ByVal aValue As String, ByVal aTipoEvento As cFormularioEventoCampo.eTipoEventoCampo)
        MyBase.New(aProp)
        Me.ValorXDefecto = aValue
        Me.TipoEvento = aTipoEvento
    End Sub
    Sub New(ByVal aProp As String, ByVal aValue As String, ByVal aTipoEvento As cFormularioEventoCampo.eTipoEventoCampo, ByVal aMsjAyuda As String)
        MyBase.New(aProp)
        Me.ValorXDefecto = aValue
        Me.TipoEvento = aTipoEvento
        Me.MsjAyuda = aMsjAyuda
    End Sub
    Protected ReadOnly Property CalculoCompleto() As Object
        Get
            Select Case TipoCalculo
                Case cCalculo.eTipoMotorCalculo.Script_SQL
                    If Valor.Trim.ToLower.StartsWith("/*[type=sql]*/") Then
                        Return Valor
                    Else
                        Return "/*[type=sql]*/" & vbNewLine & Valor
                    End If
                Case cCalculo.eTipoMotorCalculo.Script_JScript
                    If Valor.Trim.ToLower.StartsWith("/*[type=jscript]*/") Then
                        Return Valor
                    Else
                        Return "/*[type=jscript]*/" & vbNewLine & Valor
                    End If
                Case Else
                    Return Valor
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Setting the raw value also re-derives the engine from its header. Only the JScript marker is
    ''' recognised; anything else, including a value with no header, becomes Script_SQL. So text
    ''' built by CalculoCompleto for JScript restores Script_JScript when it is set back here.
    ''' </summary>
    Public Overrides WriteOnly Property ValorReal() As String
        Set(ByVal value As String)
            MyBase.ValorReal = value
            If value.Trim.ToLower.StartsWith("/*[type=jscript]*/") Then
                TipoCalculo = cCalculo.eTipoMotorCalculo.Script_JScript
            Else
                TipoCalculo = cCalculo.eTipoMotorCalculo.Script_SQL
            End If
        End Set
    End Property
    Public Overrides Function Clonar() As cPropiedad
        Dim nP As New cPropiedad_Calculo(Nombre)
        Return pclonar(nP)
    End Function
    ''' <summary>
    ''' Copies the four calculation fields, then delegates to the base copy. If NewP is not a
    ''' calculation, it is returned as is, without even the base copy.
    ''' </summary>
    Protected Overloads Overrides Function pclonar(ByVal NewP As cPropiedad) As cPropiedad
        If Not TypeOf (NewP) Is cPropiedad_Calculo Then
            Return NewP
        End If
        Dim nP As cPropiedad_Calculo = NewP
        nP.CatalogFormularioDesigner = CatalogFormularioDesigner
        nP.TipoEvento = TipoEvento
        nP.TipoCalculo = TipoCalculo
        nP.MsjAyuda = MsjAyuda
        Return MyBase.pclonar(nP)
    End Function
    ''' <summary>
    ''' Shared defaults for every factory: the group text matches
    ''' cPropiedadesAvanzadas.GRUPO_CALCULOS, there is no default value, and storage is Calculo. For
    ''' an item that does not yet exist, cPropiedadesAvanzadas.Save handles only the PA, Columna and
    ''' Subtipo kinds, so a new calculation is not inserted there; Modifica_Calculo_Desde_Disenio
    ''' inserts it directly.
    ''' </summary>
    Protected Sub SetXDefecto()
        Grupo = "¬Calculos"
        XDefecto = True
        ValorXDefecto = Nothing
        CatalogFormularioDesigner = String.Empty
        TipoValor = eTipoValor.Script
        ModificableXDisenio = True
        TipoGuardado = eTipoGuardado.Calculo
        TipoCalculo = cCalculo.eTipoMotorCalculo.Script_SQL
    End Sub
    Public Shared Function CrearPAXDefecto(ByVal aNombre As String, ByVal aTipoEvento As cFormularioEventoCampo.eTipoEventoCampo, _
                                           ByVal aTitulo As String, ByVal aDescripcion As String, ByVal aMsjAyuda As String) As cPropiedad_Calculo
        Dim mP As New cPropiedad_Calculo(aNombre)
        mP.SetXDefecto()
        mP.Titulo = aTitulo
        mP.Descripcion = aDescripcion
        mP.TipoEvento = aTipoEvento
        mP.MsjAyuda = aMsjAyuda
        mP.TipoCalculo = cCalculo.eTipoMotorCalculo.Script_SQL

        Return mP

    End Function
    ''' <summary>
    ''' Overload without help text, so MsjAyuda ends up empty.
    ''' </summary>
    Public Shared Function CrearPAXDefecto(ByVal aNombre As String, ByVal aTipoEvento As cFormularioEventoCampo.eTipoEventoCampo, _
                                           ByVal aTitulo As String, ByVal aDescripcion As String) As cPropiedad_Calculo
        Return CrearPAXDefecto(aNombre, aTipoEvento, aTitulo, aDescripcion, String.Empty)
    End Function

    ''' <summary>
    ''' The base calculation has no owner to write to. Update, Delete and Insert have empty bodies
    ''' and return the default False; the subclasses override them.
    ''' </summary>
    Public Overrides Function Update(O As Object) As Boolean
    End Function

    Public Overrides Function Delete(O As Object) As Boolean
    End Function

    Public Overrides Function Insert(O As Object) As Boolean
    End Function

    Public Overrides Function Save(O As Object) As Boolean
        Return MyBase.Save(O)
    End Function
End Class
''' <summary>
''' Calculation attached to a whole form. The owner must be a cCatalogFormulario, whose Nombre is
''' passed to cSQLDesigner as both the designer and the element key.
''' </summary>
<System.Serializable()> _
Public Class cPropiedad_CalculoFormulario : Inherits cPropiedad_Calculo
    Sub New(ByVal aProp As String)
        MyBase.New(aProp)
    End Sub
    Public Overrides Function Clonar() As cPropiedad
        Dim nP As New cPropiedad_CalculoFormulario(Nombre)
        Return pclonar(nP)
    End Function

    Public Shared Function CrearPAXDefecto(ByVal aNombre As String, ByVal aTipoEvento As cFormularioEventoCampo.eTipoEventoCampo, _
                                           ByVal aTitulo As String, ByVal aDescripcion As String, ByVal aMsjAyuda As String) As cPropiedad_CalculoFormulario
        Dim mP As New cPropiedad_CalculoFormulario(aNombre)
        mP.SetXDefecto()
        mP.Titulo = aTitulo
        mP.Descripcion = aDescripcion
        mP.TipoEvento = aTipoEvento
        mP.MsjAyuda = aMsjAyuda

        Return mP

    End Function
    Public Shared Function CrearPAXDefecto(ByVal aNombre As String, ByVal aTipoEvento As cFormularioEventoCampo.eTipoEventoCampo, _
                                           ByVal aTitulo As String, ByVal aDescripcion As String) As cPropiedad_CalculoFormulario
        Return CrearPAXDefecto(aNombre, aTipoEvento, aTitulo, aDescripcion, String.Empty)

    End Function
    Public Overrides Function Save(O As Object) As Boolean
        Return MyBase.Save(O)
    End Function

    ''' <summary>
    ''' Any other owner type yields False with no query built. cSQLDesigner.UpdateCalculo fills the
    ''' generator with the full script from CalculoCompleto and the event type, and the statement
    ''' runs only at Build_And_Execute_Update.
    ''' </summary>
    Public Overrides Function Update(O As Object) As Boolean
        If Not TypeOf (O) Is cCatalogFormulario Then Return False
        Dim otp As cCatalogFormulario = O
        Try

            Dim mst As cQueryGen = otp.BaseDatos.NewQueryGenerator
            cSQLDesigner.UpdateCalculo(otp.MiCom, mst, otp.Nombre, otp.Nombre, CalculoCompleto, TipoEvento)
            mst.DbgTipo = CDebugItem.eTipoCodigo.CodigoDisenio
            mst.DbgInfo = "cPropiedadesAvanzadas_Para_Formulario|UpdateCalc_Form(" & otp.Nombre & "," & Nombre & "=" & Valor & ")"
            mst.Build_And_Execute_Update()

            Return True
        Catch ex As Exception
            otp.TrataError(ex.Message, "UpdateCalc_form")
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Delete needs only the designer, the key and the event type; the script text is not sent.
    ''' </summary>
    Public Overrides Function Delete(O As Object) As Boolean
        If Not TypeOf (O) Is cCatalogFormulario Then Return False
        Dim otp As cCatalogFormulario = O
        Try

            Dim mst As cQueryGen = otp.BaseDatos.NewQueryGenerator
            cSQLDesigner.DeleteCalculo(otp.MiCom, mst, otp.Nombre, otp.Nombre, TipoEvento)
            mst.DbgTipo = CDebugItem.eTipoCodigo.CodigoDisenio
            mst.DbgInfo = "cPropiedadesAvanzadas_Para_Formulario|DeleteCalc_Form(" & otp.Nombre & "," & Nombre & "=" & Valor & ")"
            mst.Build_And_Execute_Delete()

            Return True
        Catch ex As Exception
            otp.TrataError(ex.Message, "DeleteCalc_Form")
            Return False

        End Try

    End Function
    Public Overrides Function Insert(O As Object) As Boolean
        If Not TypeOf (O) Is cCatalogFormulario Then Return False
        Dim otp As cCatalogFormulario = O
        Try

            Dim mst As cQueryGen = otp.BaseDatos.NewQueryGenerator
            cSQLDesigner.InsertCalculo(otp.MiCom, mst, otp.Nombre, otp.Nombre, CalculoCompleto, TipoEvento)

            mst.DbgTipo = CDebugItem.eTipoCodigo.CodigoDisenio
            mst.DbgInfo = "cPropiedadesAvanzadas_Para_Formulario|InsertCalc_Form(" & otp.Nombre & "," & Nombre & "=" & Valor & ")"
            mst.Build_And_Execute_Insert()
            Return True
        Catch ex As Exception
            O.TrataError(ex.Message, "InsertCalc_form")
            Return False
        End Try
    End Function
End Class
''' <summary>
''' Calculation attached to a design element of a form, and the owner must be a
''' cCatalogFormularioElementoDiseno. The script is stored under designer CatalogFormularioDesigner
''' with a key made of PrefijoId followed by the element Id.
''' </summary>
<System.Serializable()> _
Public Class cPropiedad_CalculoED : Inherits cPropiedad_Calculo
    Sub New(ByVal aProp As String)
        MyBase.New(aProp)
    End Sub

    ''' <summary>
    ''' Default indexer that produces the stored key. With the default prefix, Id 12 becomes _12.
    ''' </summary>
    Protected Overridable Default ReadOnly Property IdValue(ByVal id As String) As String
        Get
            Return PrefijoId & id

        End Get
    End Property
    Protected Overridable ReadOnly Property PrefijoId() As String
        Get
            Return "_"
        End Get
    End Property
    ''' <summary>
    ''' Used only to label the debug info, as in UpdateCalc_ED.
    ''' </summary>
    Protected Overridable ReadOnly Property SufijoDebug As String
        Get
            Return "_ED"
        End Get
    End Property

    ''' <summary>
    ''' Shadows the parent factory so the call returns this type; MsjAyuda is taken from Ayuda.
    ''' </summary>
    Public Shared Shadows Function CrearPAXDefecto(ByVal aNombre As String, ByVal aTipoEvento As cFormularioEventoCampo.eTipoEventoCampo, _
                                           ByVal aTitulo As String, ByVal aDescripcion As String, ByVal Ayuda As String) As cPropiedad_CalculoED
        Dim mP As New cPropiedad_CalculoED(aNombre)
        mP.SetXDefecto()
        mP.Titulo = aTitulo
        mP.Descripcion = aDescripcion
        mP.TipoEvento = aTipoEvento
        mP.MsjAyuda = Ayuda
        Return mP

    End Function
    Public Shared Shadows Function CrearPAXDefecto(ByVal aNombre As String, ByVal aTipoEvento As cFormularioEventoCampo.eTipoEventoCampo, _
                                           ByVal aTitulo As String, ByVal aDescripcion As String) As cPropiedad_CalculoED
        Return CrearPAXDefecto(aNombre, aTipoEvento, aTitulo, aDescripcion, String.Empty)
    End Function

    Public Overrides Function Clonar() As cPropiedad
        Dim nP As New cPropiedad_CalculoED(Nombre)
        Return pclonar(nP)
    End Function

    Public Overrides Function Save(O As Object) As Boolean
        Return MyBase.Save(O)
    End Function
    Public Overrides Function Update(O As Object) As Boolean
        If Not TypeOf (O) Is cCatalogFormularioElementoDiseno Then Return False
        Dim otp As cCatalogFormularioElementoDiseno = O
        Try

            Dim mst As cQueryGen = otp.BaseDatos.NewQueryGenerator
            cSQLDesigner.UpdateCalculo(otp.MiCom, mst, CatalogFormularioDesigner, IdValue(otp.Id), CalculoCompleto, TipoEvento)
            mst.DbgTipo = CDebugItem.eTipoCodigo.CodigoNecesario

            mst.DbgInfo = "cPropiedadesAvanzadas_Para_Formulario|UpdateCalc" & SufijoDebug & "(" & PrefijoId & otp.Id & "," & Nombre & "=" & Valor & ")"

            mst.Build_And_Execute_Update()

            Return True
        Catch ex As Exception
            otp.TrataError(ex.Message, "UpdateCalc_ED")
            Return False
        End Try

    End Function

    Public Overrides Function Delete(O As Object) As Boolean
        If Not TypeOf (O) Is cCatalogFormularioElementoDiseno Then Return False

        Dim otp As cCatalogFormularioElementoDiseno = O
        Try

            Dim mst As cQueryGen = otp.BaseDatos.NewQueryGenerator
            ' Insert and Delete build the key from PrefijoId directly, not through IdValue. An
            ' override of IdValue alone would therefore change only Update, while an override of
            ' PrefijoId changes all three.
            cSQLDesigner.DeleteCalculo(otp.MiCom, mst, CatalogFormularioDesigner, PrefijoId & otp.Id, TipoEvento)

            mst.DbgTipo = CDebugItem.eTipoCodigo.CodigoNecesario
            mst.DbgInfo = "cPropiedadesAvanzadas_Para_Formulario|DeleteCalc" & SufijoDebug & "(" & PrefijoId & otp.Id & "," & Nombre & "=" & Valor & ")"

            mst.Build_And_Execute_Delete()

            Return True
        Catch ex As Exception
            otp.TrataError(ex.Message, "DeleteCalc_ED")
            Return False

        End Try

    End Function

    Public Overrides Function Insert(O As Object) As Boolean
        If Not TypeOf (O) Is cCatalogFormularioElementoDiseno Then Return False
        Dim otp As cCatalogFormularioElementoDiseno = O
        Try

            Dim mst As cQueryGen = otp.BaseDatos.NewQueryGenerator
            cSQLDesigner.InsertCalculo(otp.MiCom, mst, CatalogFormularioDesigner, PrefijoId & otp.Id, CalculoCompleto, TipoEvento)
            mst.DbgTipo = CDebugItem.eTipoCodigo.CodigoNecesario
            mst.DbgInfo = "cPropiedadesAvanzadas_Para_Formulario|InsertCalc" & SufijoDebug & "(" & PrefijoId & otp.Id & "," & Nombre & "=" & Valor & ")"

            mst.Build_And_Execute_Insert()

            Return True
        Catch ex As Exception
            otp.TrataError(ex.Message, "InsertCalc_ED")
            Return False
        End Try
    End Function
End Class
''' <summary>
''' Calculation attached to a form block. It reuses the element logic with the prefix ^ and the
''' debug suffix _TAB, so block Id 12 is stored as ^12, distinct from element keys such as _12. It
''' re-implements Update, Insert and Delete to require a cCatalogFormularioBloque owner.
''' </summary>
<System.Serializable()> _
Public Class cPropiedad_CalculoTab : Inherits cPropiedad_CalculoED
    Sub New(ByVal aProp As String)
        MyBase.New(aProp)
    End Sub
    Public Overrides Function Clonar() As cPropiedad
        Dim nP As New cPropiedad_CalculoTab(Nombre)
        Return pclonar(nP)
    End Function

    Public Shared Shadows Function CrearPAXDefecto(ByVal aNombre As String, ByVal aTipoEvento As cFormularioEventoCampo.eTipoEventoCampo, _
                                          ByVal aTitulo As String, ByVal aDescripcion As String, ByVal aMsjAyuda As String) As cPropiedad_CalculoTab
        Dim mP As New cPropiedad_CalculoTab(aNombre)
        mP.SetXDefecto()
        mP.Titulo = aTitulo
        mP.Descripcion = aDescripcion
        mP.TipoEvento = aTipoEvento
        mP.MsjAyuda = aMsjAyuda
        Return mP

    End Function

    Public Shared Shadows Function CrearPAXDefecto(ByVal aNombre As String, ByVal aTipoEvento As cFormularioEventoCampo.eTipoEventoCampo, _
                                         ByVal aTitulo As String, ByVal aDescripcion As String) As cPropiedad_CalculoTab
        Return CrearPAXDefecto(aNombre, aTipoEvento, aTitulo, aDescripcion, String.Empty)
    End Function

    Protected Overrides ReadOnly Property PrefijoId() As String
        Get
            Return "^"
        End Get
    End Property
    Protected Overrides ReadOnly Property SufijoDebug As String
        Get
            Return "_TAB"
        End Get
    End Property

    Public Overrides Function Save(O As Object) As Boolean
        Return MyBase.Save(O)
    End Function

    Public Overrides Function Update(O As Object) As Boolean
        ' An owner that is not a block returns False before any generator is created.
        If Not TypeOf (O) Is cCatalogFormularioBloque Then Return False
        Dim otp As cCatalogFormularioBloque = O
        Try

            Dim mst As cQueryGen = otp.BaseDatos.NewQueryGenerator
            cSQLDesigner.UpdateCalculo(otp.MiCom, mst, CatalogFormularioDesigner, IdValue(otp.Id), CalculoCompleto, TipoEvento)
            mst.DbgTipo = CDebugItem.eTipoCodigo.CodigoNecesario
            mst.DbgInfo = "cPropiedadesAvanzadas_Para_Formulario|UpdateCalc" & SufijoDebug & "(" & PrefijoId & otp.Id & "," & Nombre & "=" & Valor & ")"

            mst.Build_And_Execute_Update()

            Return True
        Catch ex As Exception
            otp.TrataError(ex.Message, "UpdateCalc_TAB")
            Return False

        End Try

    End Function
    Public Overrides Function Insert(O As Object) As Boolean
        If Not TypeOf (O) Is cCatalogFormularioBloque Then Return False
        Dim otp As cCatalogFormularioBloque = O

        Try

            Dim mst As cQueryGen = otp.BaseDatos.NewQueryGenerator
            cSQLDesigner.InsertCalculo(otp.MiCom, mst, CatalogFormularioDesigner, IdValue(otp.Id), CalculoCompleto, TipoEvento)

            mst.DbgTipo = CDebugItem.eTipoCodigo.CodigoNecesario
            mst.DbgInfo = "cPropiedadesAvanzadas_Para_Formulario|InsertCalc" & SufijoDebug & "(" & IdValue(otp.Id) & "," & Nombre & "=" & Valor & ")"

            mst.Build_And_Execute_Insert()

            Return True
        Catch ex As Exception
            otp.TrataError(ex.Message, "InsertCalc_TAB")
            Return False
        End Try
    End Function
    Public Overrides Function Delete(O As Object) As Boolean
        If Not TypeOf (O) Is cCatalogFormularioBloque Then Return False
        Dim otp As cCatalogFormularioBloque = O
        Try

            Dim mst As cQueryGen = otp.BaseDatos.NewQueryGenerator
            cSQLDesigner.DeleteCalculo(otp.MiCom, mst, CatalogFormularioDesigner, IdValue(otp.Id), TipoEvento)
            mst.DbgTipo = CDebugItem.eTipoCodigo.CodigoNecesario
            mst.DbgInfo = "cPropiedadesAvanzadas_Para_Formulario|DeleteCalc" & SufijoDebug & "(" & IdValue(otp.Id) & "," & Nombre & "=" & Valor & ")"

            mst.Build_And_Execute_Delete()

            Return True
        Catch ex As Exception
            otp.TrataError(ex.Message, "DeleteCol_TAB")
            Return False
        End Try
    End Function

End Class
