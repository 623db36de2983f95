' Wraps one field value of a process form and carries it between storage, SQL and XML. Each
' instance holds a value plus change-tracking state and the forms it belongs to; the first
' attached form supplies its field definition, data table and record id. Setting ObjValor marks
' the value as changed. That flag, with the field definition, decides through OmitirAlGuardar_
' whether the value is written back. Shared factory methods map a field type (and a subtype string
' or catalog field) to the matching subclass. Clonar rebuilds the same subclass with the value
' copied and the tracking state reset.
Imports System.Xml
Imports _Comunes.cFecha
Imports _Comunes.cTipoDatoBasico
Imports _Comunes.cQueryGen
Imports _Comunes.cGlobal
Imports _Comunes
<system.Serializable()> Public Class cDatoProceso
  Inherits cClaseBaseConCCom

  ''' <summary>
  ''' Current value, which can be Nothing or DBNull.Value; SQL, XML and the comparison members all
  ''' treat those two the same.
  ''' </summary>
  Protected pObjValor As Object
  ''' <summary>
  ''' Stored uppercased when set through fColumnName; Clonar copies it as it stands.
  ''' </summary>
  Protected pColumnName As String = String.Empty
  Protected pTipo As eTipoCampoformulario
  ''' <summary>
  ''' Keyed by form name. Item(1), the first form added, is the primary form that pMiFormulario and
  ''' the field lookup use.
  ''' </summary>
  Protected pMisFormularios As New Collection  'Colección de los formularios en los que aparece este proceso
  ''' <summary>
  ''' Holds forms added as conditional. The same form is also in pMisFormularios, so membership here
  ''' only flags exclusion.
  ''' </summary>
  Protected pFormulariosExcluido As New Collection
  ''' <summary>
  ''' When True, OmitirAlGuardar_ always skips this value. Clonar carries it over to the copy.
  ''' </summary>
  Public Computed As Boolean = False
  ''' <summary>
  ''' Snapshot of the value taken by InicializarEstado; LimpiarDato and Clonar reset it to Nothing.
  ''' </summary>
  Protected pInicial As Object = Nothing
  Protected pValorInicializado_ As Boolean = False
  ''' <summary>
  ''' Set by the ObjValor setter when the value really changes. Cleared only by
  ''' DesMarcar_HaCambiado, LimpiarDato and InicializarEstado, never by assigning the old value
  ''' back.
  ''' </summary>
  Protected pHaCambiado_ As Boolean = False

  Public Sub New(ByRef Com As cComunArea, aTipo as eTipoCampoformulario)
    MyBase.New(Com)
    pTipo = aTipo
  End Sub

  Public Sub Marcar_HaCambiado()
    pHaCambiado_ = True
  End Sub

  Public Sub DesMarcar_HaCambiado()
    pHaCambiado_ = False
  End Sub

  Public ReadOnly Property check_HaCambiado As Boolean
    Get
      Return pHaCambiado_
    End Get
  End Property

  ''' <summary>
  ''' Checked in order. Computed or not-stored values are always skipped. A read-only field is saved
  ''' when forced, and skipped when not forced and unchanged. Anything else, including a value with
  ''' no field definition, is saved. Example: a read-only field that changed with forcing off falls
  ''' through both tests and returns False, so it is saved.
  ''' </summary>
  Default Public Overridable ReadOnly Property OmitirAlGuardar_(byVal forzarGuardarCamposEnSoloLectura As Boolean) As Boolean
    Get
      If Computed Then
        Return True
      ElseIf NoSeGuardaEnBaseDeDatos Then
        Return True
      Else
        Dim micampoDefinicion As cCatalogProcesoCampo
        ' Looks the field definition up by name in the primary form; Nothing means the value has
        ' no catalog entry.
        micampoDefinicion = IntentaEncontrarElCampo
        If micampoDefinicion IsNot Nothing Then
          'SI el campo correspondiente a este dato es de solo lecutura
          'y NO ha cambiado, lo OMITIMOS o lo VOLVEMOS a GUARDAR?
          If forzarGuardarCamposEnSoloLectura And 
             micampoDefinicion.Sololectura_ Then 
            Return False
          ElseIf micampoDefinicion.Sololectura_ And Not check_HaCambiado Then
            Return True
          End If
        End If
        Return False
      End If
    End Get
  End Property 

  Public Overridable ReadOnly Property Auditable() As Boolean
    Get
      Dim micampoDefinicion As cCatalogProcesoCampo
      micampoDefinicion = IntentaEncontrarElCampo
      If micampoDefinicion IsNot Nothing Then
        ' The field definition alone decides auditing; no definition falls to the default of True
        ' below.
        Return micampoDefinicion.Auditable
      Else
        'Si no existe definicion es decir, es una extension de la tabla
        'lo auditaremos siempre por defecto
        Return True
      End If
    End Get
  End Property

  Public Overridable ReadOnly Property NoSeGuardaEnBaseDeDatos() As Boolean
    Get
      Dim micampoDefinicion As cCatalogProcesoCampo
      micampoDefinicion = IntentaEncontrarElCampo
      If micampoDefinicion IsNot Nothing Then
        Return micampoDefinicion.NoSeGuardaEnBaseDeDatos
      Else
        'SI no existe defincion es decir, es una extension de la tabla
        'lo guardaremos siempre por defecto
        Return False
      End If
    End Get
  End Property

  Public Overridable ReadOnly Property OmitirAlLeer() As Boolean
    Get
      Dim micampoDefinicion As cCatalogProcesoCampo
      micampoDefinicion = IntentaEncontrarElCampo
      If micampoDefinicion IsNot Nothing Then
        Return micampoDefinicion.OmitirAlLeer
      Else
        'SI no existe defincion es decir, es una extension de la tabla
        'lo leeremos siempre por defecto
        Return False
      End If
    End Get
  End Property

  Public ReadOnly Property __ColumnName() As String
    Get
      ' Comes from the fColumnName getter, so it is always uppercase.
      Return fColumnName
    End Get
  End Property

  Public ReadOnly Property __Nombre As String
    Get
      Return Nombre
    End Get
  End Property

  Public ReadOnly Property RutaDeCargaDelformulario() As String
    Get
      If pMisFormularios Is Nothing Then Return String.Empty
      ' Returns on the first pass, so only the first form's load path is ever used.
      For Each miform As cCatalogFormulario In pMisFormularios
        Return miform.RutaFicheroCargaXML
      Next
      Return String.Empty
    End Get
  End Property

  Public ReadOnly Property ExcluidoDelFormulario(ByVal NombreForm As String) As Boolean
    Get
      ' Matches by form name, because AddFormulario keys the entries by Nombre.
      ExcluidoDelFormulario = pFormulariosExcluido.Contains(NombreForm)
    End Get
  End Property

  Protected Overridable ReadOnly Property pMiFormulario() As cCatalogFormulario
    Get
      If pMisFormularios Is Nothing Then Return Nothing
      ' Collection indexes start at 1, so Item(1) below is the first form added.
      If pMisFormularios.Count <= 0 Then Return Nothing
      Return CType(pMisFormularios.Item(1), cCatalogFormulario)
    End Get
  End Property

  Public Overridable ReadOnly Property MisFormularios As Microsoft.VisualBasic.Collection
    Get
      MisFormularios = pMisFormularios
    End Get
  End Property

  Public Sub AddFormulario(aForm As cCatalogFormulario, Optional ByVal EsDeFormularioCondicional As Boolean = False)
    ' A form whose name is already present is ignored, so adding twice neither throws nor
    ' duplicates.
    If aForm Is Nothing Then Exit Sub
    If Not pMisFormularios.Contains(aForm.Nombre) Then pMisFormularios.Add(aForm, aForm.Nombre)
    If EsDeFormularioCondicional Then
      ' A conditional form goes into both collections under the same key. Only the name check in
      ' ExcluidoDelFormulario reads this one.
      If Not pFormulariosExcluido.Contains(aForm.Nombre) Then pFormulariosExcluido.Add(aForm, aForm.Nombre)
    End If
  End Sub

  ''' <summary>
  ''' Único nombre de columna, utilizado en esta vista de apunte.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Overridable Property fColumnName() As String
    Get
      ' Uppercases again on read, which also covers pColumnName values written directly, such as
      ' by Clonar.
      Return pColumnName.ToUpper()
    End Get
    Set(ByVal value As String)
      pColumnName = value
      ' The value is stored as given first, so Nothing stays Nothing instead of throwing on
      ' ToUpper.
      If pColumnName IsNot Nothing Then pColumnName = pColumnName.ToUpper()
    End Set
  End Property

  Public Overridable ReadOnly Property IntentaEncontrarElCampo As cCatalogProcesoCampo
    Get
      ' Only the primary form is searched; a field defined only in a later form returns Nothing.
      If pMiFormulario IsNot Nothing Then
        If pMiFormulario.CamposFormulario IsNot Nothing Then
          If pMiFormulario.CamposFormulario.Contains(Nombre) Then
            Return CType(pMiFormulario.CamposFormulario.Item(Nombre), cCatalogProcesoCampo)
          End If
        End If
      End If
      Return Nothing
    End Get
  End Property

  ''' <summary>
  ''' Nombre del dato para el usuario.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Overridable ReadOnly Property Nombre As String
    Get
      ' Unlike fColumnName, the getter does not uppercase, so the result is whatever pColumnName
      ' holds.
      Return pColumnName
    End Get
  End Property

  Public Overridable Sub LimpiarDato()
    ' Returns to the never-loaded state: no value, no snapshot, not initialised, unchanged.
    pObjValor = Nothing
    pValorInicializado_ = False
    pHaCambiado_ = False
    pInicial = Nothing
  End Sub

  Public Overridable Sub InicializarEstado()
    ' Call after loading a value so that later assignments are measured against it as the starting
    ' point.
    pInicial = pObjValor
    pValorInicializado_ = True
    pHaCambiado_ = False
  End Sub

  ''' <summary>
  ''' Valor del AtributoCampo. Siempre un Objeto no NULL.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Overridable Property ObjValor() As Object
    Get
      ObjValor = pObjValor
    End Get
    Set(ByVal value As Object)
      ' Compares the string forms from pObj2Compare, and Nothing and DBNull both become empty. So
      ' Nothing to DBNull, or 5 to "5", does not count as a change, while "5" to "6" does.
      If pObj2Compare(pObjValor) <> pObj2Compare(value) Then
        Me.Marcar_HaCambiado()
      End If

      pObjValor = value
    End Set
  End Property

  ''' <summary>
  ''' On success returns True. When the setter throws, TrataError gets the column name and the
  ''' function ends with the default False, without setting MensajeError.
  ''' </summary>
  Public Overridable Function ModificarDato(ByVal ObjValue As Object, ByRef MensajeError As String) As Boolean
    Try
      ' Goes through the property so that overridden setters and change marking apply.
      ObjValor = ObjValue
      Return True
    Catch ex As Exception
      TrataError(ex, "ModificarDatoProceso(" & fColumnName & ")")
    End Try
  End Function

  Public ReadOnly Property TablaDatos() As String
    Get
      If pMiFormulario Is Nothing Then Return String.Empty
      Return pMiFormulario.TablaDatos
    End Get
  End Property

  Public ReadOnly Property NbTablaOriginal As String
    Get
      If pMiFormulario Is Nothing Then Return String.Empty
      Return pMiFormulario.NbTablaOriginal
    End Get
  End Property

  Public Overridable Property IdRegistroDatos() As String
    Get
      If pMiFormulario Is Nothing Then Return String.Empty
      ' Reads the record id from the primary form only.
      Return pMiFormulario.IdRegistroDatos
    End Get
    Set(ByVal value As String)
      ' Writes the id to every attached form so all of them point at the same record.
      For Each miform As cCatalogFormulario In pMisFormularios
        miform.IdRegistroDatos = value
      Next
    End Set
  End Property

  Public ReadOnly Property NombreIdColumn() As String
    Get
      If pMiFormulario Is Nothing Then Return String.Empty
      Return pMiFormulario.NbCampoID
    End Get
  End Property

  Public Overridable ReadOnly Property SQlQueryParam2Insert(ByVal NbColumn As String) As _Comunes.cQueryGen.cParam2Insert
    Get
      ' A missing value becomes an explicit NULL expression rather than a text parameter.
      If ObjValor Is DBNull.Value Or ObjValor Is Nothing Then
        Return New cParam2Insert_Expr(New cExpNull, NbColumn)
      Else
        ' The base class always sends the value as text; the column name is given by the caller.
        Return New cParam2Insert(String.Empty, ObjValor, eTipoDato.Texto, NbColumn)
      End If
    End Get
  End Property

  Public Overridable ReadOnly Property SQlQueryParam2ReglaIncremental(ByVal ParametroResultadoIncrementar As _Comunes.cQueryGen.cParam2Insert, ByVal NbColumn As String) As cParam2Insert
    Get
      ' Builds NbColumn = ISNULL(COL,0) + ISNULL(param,0). Example: for column SALDO it adds the
      ' given parameter to the stored value, and a NULL on either side counts as 0.
      Dim miparamentro_mismo As New cExpFuncion("ISNULL", fColumnName.ToUpper, 0)
      Dim miparametro_incremento As New cExpFuncion("ISNULL", ParametroResultadoIncrementar, 0)
      Return New cParam2Insert_Expr(New cExpFuncion("+", miparamentro_mismo, miparametro_incremento), NbColumn)
    End Get
  End Property

  Public Overridable Function Add2SQLCamposVista(Q As _Comunes.cQueryGen, 
                                                 aCampo As cCatalogProcesoCampo, ByVal aAliasAs As String
                                                ) As _Comunes.cQueryGen.cExp
    'Añade el nombre de esta columna a la SELECT S 
    If cUtilCadena.IsNull(aAliasAs) Then aAliasAs = Me.pColumnName
    ' Only a different alias is emitted, so the column is not aliased to its own name.
    If pColumnName.Trim = aAliasAs.Trim Then
      Add2SQLCamposVista = Q.AddColumna(New cExpCol(Me.pColumnName, Nothing, Me.TablaDatos))
    Else
      Add2SQLCamposVista = Q.AddColumna(New cExpCol(Me.pColumnName, aAliasAs, Me.TablaDatos))
    End If
  End Function

  Public Overridable Function Add2SQLCamposVista(Q As _Comunes.cQueryGen, ByVal aCampo As cCatalogProcesoCampo) As _Comunes.cQueryGen.cExp
    Return Add2SQLCamposVista(Q, aCampo, Me.pColumnName)
  End Function

  Public Enum eModoSqlValue
    AniadirComillas = 0
    SinAniadirComillas = 1
  End Enum

  ''' <summary>
  ''' Forwards straight to SQlValue, so subclasses that override SQlValue change this too.
  ''' </summary>
  Public Overridable ReadOnly Property ReplaceValue(ByVal modo As eModoSqlValue) As String
    Get
      Return SQlValue(modo)
    End Get
  End Property

  Public Overridable ReadOnly Property SQlValue(ByVal Modo As eModoSqlValue) As String
    Get
      ' Null values yield the bare keyword NULL.
      If ObjValor Is DBNull.Value Or ObjValor Is Nothing Then
        Return "NULL"
      Else
        ' Trims and doubles each single quote. Example: " O'Neil " becomes O''Neil. The base class
        ' adds no surrounding quotes in either mode.
        SQlValue = ObjValor.ToString.Trim.Replace("'", "''")
      End If
    End Get
  End Property

  ''' <summary>
  ''' The base class keeps the incoming string as is; subclasses can override this to turn it into
  ''' their own value type.
  ''' </summary>
  Public Overridable ReadOnly Property StrXMLAjaxValue2CorrectObject(ByVal aStr As String) As Object
    Get
      Return aStr
    End Get
  End Property

  Public Overridable ReadOnly Property StrSerializedJSONValue2CorrectObject(ByVal aObj As Object) As Object
    Get
      Return aObj
    End Get
  End Property

  Public Overridable ReadOnly Property SQlAsignacion_(ByVal ParaUpdate As Boolean) As String
    Get
      If ParaUpdate Then
        ' For updates this yields COL=value using the uppercased column name. Otherwise it yields
        ' only the value, as for an INSERT values list.
        SQlAsignacion_ = fColumnName.ToUpper & "=" & SQlValue(eModoSqlValue.AniadirComillas)
      Else
        SQlAsignacion_ = SQlValue(eModoSqlValue.AniadirComillas)
      End If
    End Get
  End Property

  Public Overridable ReadOnly Property XMLValue As String
    Get
      ' In XML a missing value is an empty string, not NULL.
      If ObjValor Is DBNull.Value Or ObjValor Is Nothing Then
        Return String.Empty
      Else
        Return ObjValor.ToString.Trim
      End If
    End Get
  End Property

  ''' <summary>
  ''' Reads the field directly, so overrides of ObjValor are bypassed.
  ''' </summary>
  Public Overridable ReadOnly Property pObj2JSvalue As Object
    Get
      Return pObjValor
    End Get
  End Property

  Public Overridable ReadOnly Property IsNull() As Boolean
    Get 
      Return ObjValor Is DBNull.Value Or ObjValor Is Nothing
    End Get
  End Property

  Public Overridable ReadOnly Property EsValido As Boolean
    Get
      Return True
    End Get
  End Property 

  Public Overridable ReadOnly Property EsIgualQue(ByVal Obj2Compare As Object) As Boolean
    Get
      ' Uses the same string conversion as change detection, so Nothing, DBNull and "" all count
      ' as equal.
      Return pObj2Compare(ObjValor) = pObj2Compare(Obj2Compare)
    End Get
  End Property

  Protected Overridable Function pObj2Compare(ByVal Obj As Object) As String
    ' Maps both kinds of missing value to the empty string, so they compare equal to each other
    ' and to "".
    If Obj Is DBNull.Value Or Obj Is Nothing Then Return String.Empty
    Return Obj.ToString
  End Function

  Protected Function pObj2Null(ByVal Obj As Object) As Object
    ' Converts DBNull to Nothing and passes every other value through.
    Return IIf(Obj Is DBNull.Value, Nothing, Obj)
  End Function
  Public Overrides Function ToString() As String
    ' Only Nothing is handled here; DBNull.Value.ToString already yields an empty string.
    If ObjValor Is Nothing Then Return String.Empty
    Return ObjValor.ToString
  End Function

  Public Overridable Function ActualizaNodoXML(ByRef aXMLCampo As XmlNode) As Boolean
    Try
      ' Writes XMLValue into the node's "valor" attribute, creating it through the owner document
      ' when it is missing.
      Dim miatt As System.Xml.XmlAttribute = aXMLCampo.Attributes("valor")
      If miatt Is Nothing Then
        miatt = aXMLCampo.OwnerDocument.CreateAttribute("valor")
        miatt.Value = Me.XMLValue
        aXMLCampo.Attributes.Append(miatt)
      Else
        miatt.Value = Me.XMLValue
      End If
      Return True
    Catch ex As Exception
      TrataError(ex, "ActualizaNodoXML")
      ' Nothing in a Boolean function becomes False, so failure is reported as False after
      ' TrataError.
      Return Nothing
    End Try
  End Function

  Public Overridable ReadOnly Property Valor2PlantillaExcel As Object
    Get
      Return Me.ToString
    End Get
  End Property
 

  ''' <summary>
  ''' Passes the field's decimal count as the subtype string so that the NumericoDecimal branch can
  ''' parse it. Example: Decimales 4 becomes "4" and then 4 decimals.
  ''' </summary>
  Protected Shared Function GetApropiateDatoProcesoBASE(ByVal acom As cComunArea, ByVal aTipo As eTipoCampoformulario, aCampo As cCatalogProcesoCampo) As cDatoProceso
    Dim midecimales As Integer
    midecimales = aCampo.Decimales
    Return GetApropiateDatoProcesoBASE(acom, aTipo, midecimales.ToString)
  End Function

  Public Overridable ReadOnly Property ProcedeDeUnion() As Boolean
    Get
      ' Requires "__" after at least one character. Example: CLI__NOMBRE matches at index 3, but
      ' __NOMBRE (index 0) does not.
      Return fColumnName.Trim.IndexOf("__") > 0
    End Get
  End Property

  Public Overridable ReadOnly Property NombreTablaDeUnion() As String
    Get
      If ProcedeDeUnion Then
        NombreTablaDeUnion = fColumnName.Trim.Substring(1, fColumnName.Trim.IndexOf("__") - 1)
      Else
        Return String.Empty
      End If
    End Get
  End Property

 
  ''' <summary>
  ''' Builds the types that need nothing beyond the type code and subtype. CampoAvanzado, Combo and
  ''' Formulario deliberately return Nothing so the public overloads can resolve them. Unknown types
  ''' and exceptions also give Nothing.
  ''' </summary>
  Protected Shared Function GetApropiateDatoProcesoBASE(ByVal acom As cComunArea, ByVal aTipo As eTipoCampoformulario, ByVal aSubtipo As String
                                                                  ) As cDatoProceso
    Dim m_ As cDatoProceso
    Try
      m_ = Nothing
      Select Case aTipo
        Case eTipoCampoformulario.Imagen, eTipoCampoformulario.SelectorArchivos
          m_ = New cDatoProcesoArchivo(acom, aTipo)
        Case eTipoCampoformulario.SiNo
          m_ = New cDatoProcesoBoolean(acom, aTipo)
        Case eTipoCampoformulario.NumericoEntero
          m_ = New cDatoProcesoNumeroEntero(acom, aTipo)
        Case eTipoCampoformulario.NumericoDecimal
          ' Decimal places default to 2 and are replaced only when the subtype is numeric.
          ' Example: "3" gives 3, while "" or "abc" keeps 2.
          Dim midecimales As Integer = 2
          If IsNumeric(aSubtipo) Then
            midecimales = CInt(Val(aSubtipo))
          End If
          m_ = New cDatoProcesoNumeroDecimal(acom, aTipo, midecimales)
        Case eTipoCampoformulario.CodigoCuentaCliente
          m_ = New cDatoProcesoCCC(acom, aTipo)
        Case eTipoCampoformulario.CodigoCuentaClienteCorto
          m_ = New cDatoProcesoCCCCorto(acom, aTipo)
        Case eTipoCampoformulario.Texto, eTipoCampoformulario.TextoLargo, 
             eTipoCampoformulario.Nif, eTipoCampoformulario.CifNif, eTipoCampoformulario.Comision
             ' Text-like types share one class; a maximum length of 0 is passed here.
             m_ = New cDatoProcesoTexto(acom, aTipo, 0)
        Case eTipoCampoformulario.Web
             m_ = New cDatoProcesoWeb(acom, aTipo, 0)
        Case eTipoCampoformulario.eMail
             m_ = New cDatoProcesoEMail(acom, aTipo, 0)
        Case eTipoCampoformulario.TextoHTML
           m_ = New cDatoProcesoTextHTML(acom, aTipo)
        Case eTipoCampoformulario.Fecha 
           m_ = New cDatoProcesoFecha(acom, aTipo)
        Case eTipoCampoformulario.FechaHora
             m_ = New cDatoProcesoFechaHora(acom, aTipo)
        Case eTipoCampoformulario.FechaHoraSegundos
             m_ = New cDatoProcesoFechaHoraSegundos(acom, aTipo)
        Case eTipoCampoformulario.Hora
             m_ = New cDatoProcesoHora(acom, aTipo)
        Case eTipoCampoformulario.SelectorEmpleados 
             m_ = New cDatoProcesoEmpleado(acom, aTipo)
        Case eTipoCampoformulario.SelectorClientes
             m_ = New cDatoProcesoCliente(acom, aTipo)
        Case eTipoCampoformulario.SelectorObjetivos
             m_ = New cDatoProcesoProyecto(acom, aTipo)
        Case eTipoCampoformulario.SelectorContactos
             m_ = New cDatoProcesoContacto(acom, aTipo)
        Case eTipoCampoformulario.Lista
             m_ = New cDatoProcesoLista(acom, aTipo)
        Case eTipoCampoformulario.Diagrama
             m_ = New cDatoProcesoDiagrama(acom, aTipo)
        Case eTipoCampoformulario.DiagramaProceso
             m_ = New cDatoProcesoDiagramaProceso(acom, aTipo)
        Case eTipoCampoformulario.CampoAvanzado, eTipoCampoformulario.Combo, eTipoCampoformulario.Formulario
          'Necesitamos código para averiguar que es un entidad valor o formulario en loadRec
          m_ = Nothing
        Case eTipoCampoformulario.EditorCodigo
          m_ = New cDatoProcesoEditorCodigo(acom, aTipo)
        Case Else
          'Dato sin definir
      End Select
      Return m_
    Catch ex As Exception
      Return Nothing
    End Try
  End Function 'GetApropiateDatoProceso

  ''' <summary>
  ''' Resolves from a subtype string and table name, for use when no catalog field object is
  ''' available. Returns Nothing for types that neither step handles, or when anything throws.
  ''' </summary>
  Public Shared Function GetApropiateDatoProceso(ByVal acom As cComunArea, ByVal aTipo As eTipoCampoformulario, 
                                   ByVal aSubtipo As String, ByVal aNBTabla As String, 
                                   ByVal aFormulario As cCatalogFormulario
                                   ) As cDatoProceso
    Dim m_ As cDatoProceso
    Try
      '----------------------------------------------
      '1-Intentamos si la podemos resolver simple, sin el campo que necesita ayuda
      m_ = GetApropiateDatoProcesoBASE(acom, aTipo, aSubtipo)
      ' Any type the base factory builds returns here, so the Select below only sees the three
      ' types the base factory leaves to Nothing, plus unknown ones.
      If m_ IsNot Nothing Then Return m_

      '----------------------------------------------
      '1-Si se puede resolver sin ayuda, nos vamos
      Select Case aTipo
        Case eTipoCampoformulario.CampoAvanzado 
          Dim mifrm As String
          ' The form name for an advanced field is derived from the table name.
          mifrm = CStr(cCatalogProcesoCampo_Avanzado.NBTabla2NombreFormulario(aNBTabla))
          Return New cDatoProcesoCampoAvanzado(acom, aTipo, mifrm)
        Case eTipoCampoformulario.Combo 
          ' The subtype decides between the open and the closed combo.
          If cCatalogProcesoCampo_Combo.Subtipo2EsSelectorAbierto(aSubtipo) Then
            Return New cDatoProcesoComboAbierto(acom, aTipo)
          Else
            Return New cDatoProcesoCombo(acom, aTipo)
          End If
        Case eTipoCampoformulario.Formulario 
          Dim midato_NumeroDeRegistros As Integer
          Dim midato_NbForm As String
          Dim midato_NbFormCol As String
          ' Record limit, form name and column-form name are all decoded from the same subtype
          ' string.
          midato_NumeroDeRegistros = cCatalogProcesoCampo_Formulario.Subtipo2NumeroDeRegistros(aSubtipo)
          midato_NbForm = cCatalogProcesoCampo_Formulario.Subtipo2NombreFormulario(aSubtipo)
          midato_NbFormCol = cCatalogProcesoCampo_Formulario.Subtipo2NombreFormularioColumnas(aSubtipo)
          ' The schema is taken from the owning form when there is one; otherwise Nothing is
          ' passed.
          If aFormulario Is Nothing Then
            Return New cDatoProcesoFormulario(acom, aTipo, midato_NbForm, midato_NbFormCol, midato_NumeroDeRegistros, Nothing)
          Else
            Return New cDatoProcesoFormulario(acom, aTipo, midato_NbForm, midato_NbFormCol, midato_NumeroDeRegistros, aFormulario.MiEsquemaXML)
          End If
        Case Else

      End Select
      Return m_
    Catch ex As Exception
      Return Nothing
    End Try
  End Function 'GetApropiateDatoProceso

  ''' <summary>
  ''' Same resolution as the string overload, but it reads the settings from the catalog field. A
  ''' null aCampo, or one that is not the subclass the type expects, throws inside the Try, and the
  ''' result is Nothing.
  ''' </summary>
  Public Shared Function GetApropiateDatoProceso(ByVal acom As cComunArea, ByVal aTipo As eTipoCampoformulario, 
                                                 ByVal aCampo As cCatalogProcesoCampo, aFormulario As cCatalogFormulario
                                                 ) As cDatoProceso
    Dim m_ As cDatoProceso
    Try
      '----------------------------------------------
      '1-Intentamos si la podemos resolver simple, sin el campo que necesita ayuda
      m_ = GetApropiateDatoProcesoBASE(acom, aTipo, aCampo)
      If m_ IsNot Nothing Then Return m_

      '----------------------------------------------
      '1-Si se puede resolver sin ayuda, nos vamos
      Select Case aTipo
        Case eTipoCampoformulario.CampoAvanzado 
          Dim midatoproceso As cCatalogProcesoCampo_Avanzado
          Dim mifrm As String
          ' The cast requires the catalog field to be the advanced subclass; any other class
          ' throws here.
          midatoproceso = CType(aCampo, cCatalogProcesoCampo_Avanzado)
          mifrm = midatoproceso.NombreFormulario
          Return New cDatoProcesoCampoAvanzado(acom, aTipo, mifrm)
        Case eTipoCampoformulario.Combo 
          Dim midatoproceso As cCatalogProcesoCampo_Combo
          midatoproceso = CType(aCampo, cCatalogProcesoCampo_Combo)
          ' The field's SelectorAbierto flag picks the open combo, as the subtype does in the
          ' other overload.
          If midatoproceso.SelectorAbierto Then
            Return New cDatoProcesoComboAbierto(acom, aTipo)
          Else
            Return New cDatoProcesoCombo(acom, aTipo)
          End If
        Case eTipoCampoformulario.SelectorClientes
          Return New cDatoProcesoCombo(acom, aTipo)
        Case eTipoCampoformulario.Formulario 
          Dim midatoproceso As cCatalogProcesoCampo_Formulario
          Dim midato_NbFormCol As String
          ' The form name, column-form name and record limit come from the formulario catalog
          ' field.
          midatoproceso = CType(aCampo, cCatalogProcesoCampo_Formulario)
          midato_NbFormCol = midatoproceso.NombreFormularioColumnas
          If aFormulario Is Nothing Then
            Return New cDatoProcesoFormulario(acom, aTipo, midatoproceso.NombreFormulario, midato_NbFormCol, 
                                              midatoproceso.LimiteRegistros, Nothing
                                              )
          Else
            Return New cDatoProcesoFormulario(acom, aTipo, midatoproceso.NombreFormulario, midato_NbFormCol, 
                                              midatoproceso.LimiteRegistros, aFormulario.MiEsquemaXML
                                              )
          End If
        Case Else

      End Select
      Return m_
    Catch ex As Exception
      Return Nothing
    End Try
  End Function 'GetApropiateDatoProceso

  ''' <summary>
  ''' Creates a fresh object of the same concrete class. The first matching TypeOf branch wins, so a
  ''' class listed after one it derives from would be cloned as that earlier class. Formulario and
  ''' CampoAvanzado values are cloned as plain cDatoProceso.
  ''' </summary>
  Public Overridable Function Clonar() As cDatoProceso
    Dim miclass As cDatoProceso = Nothing
    'Creamos una instancia de su misma clase, puede ser un objeto dereivado, un combo por ejemplo
    If TypeOf Me Is cDatoProcesoCombo Then
      miclass = New cDatoProcesoCombo(Me.MiCom, pTipo)
    ElseIf TypeOf Me Is cDatoProcesoLista Then 
      miclass = New cDatoProcesoLista(Me.MiCom, pTipo)
    ElseIf TypeOf Me Is cDatoProcesoCCC Then
      miclass = New cDatoProcesoCCC(MiCom, pTipo)
    ElseIf TypeOf Me Is cDatoProcesoCCCCorto Then
      miclass = New cDatoProcesoCCCCorto(MiCom, pTipo)
    ElseIf TypeOf Me Is cDatoProcesoTexto Then
       miclass = New cDatoProcesoTexto(MiCom, pTipo, CType(Me, cDatoProcesoTexto).LongitudMaxima)
    ElseIf TypeOf Me Is cDatoProcesoEMail Then
      miclass = New cDatoProcesoEMail(MiCom, pTipo, CType(Me, cDatoProcesoEMail).LongitudMaxima)
    ElseIf TypeOf Me Is cDatoProcesoWeb Then
      miclass = New cDatoProcesoWeb(MiCom, pTipo, CType(Me, cDatoProcesoWeb).LongitudMaxima)
    ElseIf TypeOf Me Is cDatoProcesoTextHTML Then
       miclass = New cDatoProcesoTextHTML(MiCom, pTipo)
    ElseIf TypeOf Me Is cDatoProcesoNumeroEntero Then
      miclass = New cDatoProcesoNumeroEntero(MiCom, pTipo)
    ElseIf TypeOf Me Is cDatoProcesoNumeroDecimal Then 
      ' The clone gets -1 as its decimal argument, not the source's decimal count.
      miclass = New cDatoProcesoNumeroDecimal(MiCom, pTipo, -1)
    ElseIf TypeOf Me Is cDatoProcesoBoolean Then
      miclass = New cDatoProcesoBoolean(MiCom, pTipo)
    ElseIf TypeOf Me Is cDatoProcesoArchivo Then 
      miclass = New cDatoProcesoArchivo(MiCom, pTipo)  
    ElseIf TypeOf Me Is cDatoProcesoFecha Then
      miclass = New cDatoProcesoFecha(MiCom, pTipo)
    ElseIf TypeOf Me Is cDatoProcesoHora Then
      miclass = New cDatoProcesoHora(MiCom, pTipo)
    ElseIf TypeOf Me Is cDatoProcesoFechaHoraSegundos Then
      miclass = New cDatoProcesoFechaHoraSegundos(MiCom, pTipo)
    ElseIf TypeOf Me Is cDatoProcesoFechaHora Then
      miclass = New cDatoProcesoFechaHora(MiCom, pTipo)
    ElseIf TypeOf Me Is cDatoProcesoProyecto Then
      miclass = New cDatoProcesoProyecto(MiCom, pTipo)
    ElseIf TypeOf Me Is cDatoProcesoEmpleado Then
      miclass = New cDatoProcesoEmpleado(MiCom, pTipo)
    ElseIf TypeOf Me Is cDatoProcesoDiagrama Then
      miclass = New cDatoProcesoDiagrama(MiCom, pTipo)
    ElseIf TypeOf Me Is cDatoProcesoProyecto Then
      miclass = New cDatoProcesoProyecto(MiCom, pTipo)
    ElseIf TypeOf Me Is cDatoProcesoFormulario Then
      miclass = New cDatoProceso(MiCom, pTipo)
    ElseIf TypeOf Me Is cDatoProcesoCampoAvanzado Then
      miclass = New cDatoProceso(MiCom, pTipo)
    ElseIf TypeOf Me Is cDatoProcesoContacto Then
      miclass = New cDatoProcesoContacto(MiCom, pTipo)
    ElseIf TypeOf Me Is cDatoProcesoCliente Then
      miclass = New cDatoProcesoCliente(MiCom, pTipo)
    ElseIf TypeOf Me Is cDatoProcesoDiagramaProceso Then
      miclass = New cDatoProcesoDiagramaProceso(MiCom, pTipo)
    ElseIf TypeOf Me Is cDatoProcesoEditorCodigo Then
      miclass = New cDatoProcesoEditorCodigo(MiCom, pTipo)
    Else
      miclass = New cDatoProceso(MiCom, pTipo)
    End If
    'Copiamos los valores
    miclass.pObjValor = pObjValor
    miclass.pColumnName = pColumnName
    ' The clone starts with no forms, so its pMiFormulario is Nothing and it has no field
    ' definition until AddFormulario is called.
    miclass.pMisFormularios = New Collection
    ' Assigns the same collection object, so exclusions added later through either instance show
    ' up in both.
    miclass.pFormulariosExcluido = pFormulariosExcluido
    ' Tracking is reset, so the clone counts as unchanged and uninitialised whatever the source's
    ' state was.
    miclass.pHaCambiado_ = False
    miclass.pValorInicializado_ = False
    miclass.pInicial = Nothing
    miclass.Computed = Me.Computed
    Return miclass
  End Function 'Clonamos

  Public Overridable Function SoyIgualQue(ByVal Obj As Object) As Boolean
    ' Two Nothing values count as equal. A Nothing on only one side goes on to the late-bound
    ' comparison.
    If (Obj Is Nothing) And (ObjValor Is Nothing) Then Return True
    '----------------------
    'Necesito comparar con otro tipo
    '   Cuando quiero comparar con otro no tengo que comprobar su tipo en tiempo de ejecución
    'por que la conversion se hace por el compilador
    '   Es decir sobrecarga el operador = y su pasa cualquier objeto tipo que sea siempre
    'funcionará si él sabe convertilo.
    'Así puedo pasarle un Objeto texto, numerico o fecha
    '   Eso ha querido hacer el programador original, pero la implementación se repite
    'uno por tipo de dato, y funciona siempre, asi pues quito esta rutina,
    'y la pongo en todos los tipo de objetos.

    If TypeOf Obj Is cDatoProceso Then
      ' Unwraps another cDatoProceso to its value and compares again, so wrapped and raw values
      ' are handled the same way.
      Return SoyIgualQue(CType(Obj, cDatoProceso).ObjValor)
    Else
      Try
        ' Late-bound equality, so mixed types compare by whatever conversion the runtime applies.
        ' Any conversion failure is reported as not equal.
        Return ObjValor = Obj
      Catch ex As Exception
        Return False
      End Try
    End If
  End Function

  Public Overridable Function SoyMayorQue(ByVal Obj As Object) As Boolean
    ' Two Nothing values are equal, so neither is greater.
    If (Obj Is Nothing) And (ObjValor Is Nothing) Then Return False

    If TypeOf Obj Is cDatoProceso Then
      Return SoyMayorQue(CType(Obj, cDatoProceso).ObjValor)
    Else
      Try
        ' Late-bound comparison; types that cannot be compared give False instead of throwing.
        Return ObjValor > Obj
      Catch ex As Exception
        Return False
      End Try
    End If
  End Function

  Public Overridable Function SoyMenorQue(ByVal Obj As Object) As Boolean
    ' As in SoyMayorQue, two Nothing values are never less than each other.
    If (Obj Is Nothing) And (ObjValor Is Nothing) Then Return False

    If TypeOf Obj Is cDatoProceso Then
      Return SoyMenorQue(CType(Obj, cDatoProceso).ObjValor)
    Else
      Try
        Return ObjValor < Obj
      Catch ex As Exception
        Return False
      End Try
    End If
  End Function

  Public Function SoyMayorOIgualQue(ByVal Obj As Object) As Boolean
    ' Tries the greater-than test first and falls back to equality, so both are late-bound and
    ' fail quietly to False.
    If SoyMayorQue(Obj) Then
      Return True
    ElseIf SoyIgualQue(Obj) Then
      Return True
    Else
      Return False
    End If
  End Function

  Public Function SoyMenorOIgualQue(ByVal Obj As Object) As Boolean
    If SoyMenorQue(Obj) Then
      Return True
    ElseIf SoyIgualQue(Obj) Then
      Return True
    Else
      Return False
    End If
  End Function

  Public Function SoyDistintoDe(ByVal Obj As Object) As Boolean
    Return Not SoyIgualQue(Obj)
  End Function

  Public Function EstoyEntre(ByVal Obj1 As Object, ByVal Obj2 As Object) As Boolean
    ' Both bounds are inclusive. Example: 5 lies between 1 and 10, and between 5 and 5, but not
    ' between 6 and 10.
    If SoyMayorOIgualQue(Obj1) AndAlso SoyMenorOIgualQue(Obj2) Then
      Return True
    Else
      Return False
    End If
  End Function

  Public Function NoEstoyEntre(ByVal Obj1 As Object, ByVal Obj2 As Object) As Boolean
    ' Also True whenever either bound comparison fails, because those tests return False on error.
    Return Not EstoyEntre(Obj1, Obj2)
  End Function

  '-----------------------------------
  '20090321 Delegacion de la consulta SQL
  Public Overridable Function CreateColumn(ByVal MiTipoDato As cCatalogFormularioTipoDatos, ByVal MiTabla As String, ByVal precision As Integer, ByVal Null As Boolean) As Boolean
    ' The base class creates nothing and reports success.
    Return True
  End Function

  Public Overridable Function DeleteColumn(ByVal MiTipoDato As cCatalogFormularioTipoDatos, ByVal MiTabla As String, ByVal precision As Integer, ByVal Null As Boolean) As Boolean
    ' Drops this column from the primary form's data table; a form must be attached first.
    BaseDatos.DeleteColumn(pMiFormulario.TablaDatos, fColumnName)
    Return True
  End Function
End Class
