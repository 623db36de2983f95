' Defines the field-value types for process data: boolean, client, contact, employee and date-only
' fields. Each type turns the value it holds in ObjValor into an insert parameter, SQL literal
' text, XML text, a JavaScript value, display text and a comparison key, and adds its database
' column. The contact and employee setters turn an integer key into an object loaded from the
' database. Setters call Marcar_HaCambiado only when the pObj2Compare key of the new value differs
' from the old one. Option Strict Off allows the late-bound comparisons and the implicit Object
' conversions these classes depend on.
Option Strict Off
Option Explicit On

Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports _Comunes
Imports _Comunes.cUtilidades

''' <summary>
''' Stores a boolean; any non-null value becomes 1 or 0 in SQL and XML through pObj2Boolean, and
''' DBNull or Nothing becomes a NULL expression or empty text.
''' </summary>
<Serializable()> Public Class cDatoProcesoBoolean
   Inherits cDatoProceso

   Public Sub New(ByRef Com As cComunArea, ByVal aTipo As eTipoCampoformulario)
      MyBase.New(Com, aTipo)
   End Sub

   Public Overrides ReadOnly Property SQlQueryParam2Insert(ByVal NbColumn As String) As cQueryGen.cParam2Insert
      Get
         ' Or evaluates both sides, which is harmless here because neither test can throw.
         If ObjValor Is System.DBNull.Value Or IsNothing(ObjValor) Then
            Return New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, NbColumn)
         End If
         ' A non-null value is sent as the integer 1 or 0, so the column receives a number and not
         ' a boolean literal.
         Return New cQueryGen.cParam2Insert(String.Empty, IIf(pObj2Boolean(ObjValor), 1, 0), cQueryGen.eTipoDato.NumericoEntero, NbColumn)
      End Get
   End Property

   Public Overrides Function Add2SQLCamposVista(ByVal Q As cQueryGen, _
                     ByVal aCampo As cCatalogProcesoCampo, _
                     ByVal aAliasAs As String) As cQueryGen.cExp
      Return MyBase.Add2SQLCamposVista(Q, aCampo, aAliasAs)
   End Function

   Public Overrides ReadOnly Property SQlValue(ByVal Modo As cDatoProceso.eModoSqlValue) As String
      Get
         If ObjValor Is System.DBNull.Value Or IsNothing(ObjValor) Then
            Return "NULL"
         End If
         Return IIf(pObj2Boolean(ObjValor), "1", "0")
      End Get
   End Property

   Public Overrides ReadOnly Property XMLValue() As String
      Get
         ' XML gives empty text for null, so unlike ToString and BoolValue it keeps null apart
         ' from False.
         If ObjValor Is System.DBNull.Value Or IsNothing(ObjValor) Then _
                 Return String.Empty
         Return IIf(pObj2Boolean(ObjValor), "1", "0")
      End Get
   End Property

   Public Overrides ReadOnly Property IsNull() As Boolean
      Get
         Return ObjValor Is System.DBNull.Value Or IsNothing(ObjValor)
      End Get
   End Property

   Public ReadOnly Property BoolValue() As Boolean
      Get
         ' Reading through this property loses null, because null returns False.
         If ObjValor Is System.DBNull.Value Or IsNothing(ObjValor) Then Return False
         Return pObj2Boolean(ObjValor)
      End Get
   End Property

   Public Overrides Function ToString() As String
      ' The localized "No" word stands for both null and False, so the display cannot tell them
      ' apart.
      If IsNothing(ObjValor) Or ObjValor Is System.DBNull.Value Then Return MiCom.GetWord("¬No")
      Return MiCom.GetWord(IIf(pObj2Boolean(ObjValor), "¬Sí", "¬No"))
   End Function

   Public Overrides ReadOnly Property EsIgualQue(ByVal Obj As Object) As Boolean
      Get
         ' Both sides become "True" or "False" text before the comparison, so "no", 0 and DBNull
         ' all equal a stored False.
         Return pObj2Compare(Obj) = pObj2Compare(ObjValor)
      End Get
   End Property

   ''' <summary>
   ''' Numeric input is checked first, so a padded " 0 " string becomes False through Val and "2"
   ''' becomes True. A non-numeric string is False only for "false" or "no" after trimming and
   ''' lowercasing; any other text, such as "yes" or "abc", is True. Values of other types go to
   ''' CBool, which throws if it cannot convert them.
   ''' </summary>
   Protected Function pObj2Boolean(ByVal Obj As Object) As Boolean
      If Obj Is System.DBNull.Value Or IsNothing(Obj) Then Return False
      If IsNumeric(Obj) Then
         Return IIf(Val(Obj) = 0, False, True)
      ElseIf TypeOf (Obj) Is String Then
         Dim s As String = Obj.ToString.Trim.ToLower
         If s = "0" Or s = "false" Or s = "no" Then
            Return False
         Else
            Return True
         End If
      End If
      Return CBool(Obj)
   End Function

   Protected Overrides Function pObj2Compare(ByVal Obj As Object) As String
      If Obj Is System.DBNull.Value Or IsNothing(Obj) Then Return CStr(False)
      Return CStr(pObj2Boolean(Obj))
   End Function

   Public Overrides ReadOnly Property pObj2JSvalue() As Object
      Get
         ' Reads the backing field directly; null gives 0.
         Return IIf(pObj2Boolean(pObjValor), 1, 0)
      End Get
   End Property

   Public Overridable ReadOnly Property Obj2Boolean() As Boolean
      Get
         ' Uses the shared cUtilObject helper and not pObj2Boolean, so its conversion rules are
         ' those of that helper.
         Return cUtilObject.Obj2Boolean(ObjValor)
      End Get
   End Property


   Public Overrides Function SoyIgualQue(ByVal Obj As Object) As Boolean
      ' Two Nothings count as equal. A cDatoProceso argument is unwrapped to its ObjValor and
      ' compared again.
      If IsNothing(Obj) And IsNothing(ObjValor) Then
         Return True
      ElseIf TypeOf Obj Is cDatoProceso Then
         Return SoyIgualQue(CType(Obj, cDatoProceso).ObjValor)
      End If
      ' After normalizing, null and False are the same, so null and "no" count as equal.
      Dim mbObj As Boolean = pObj2Boolean(Obj)
      Dim mbValor As Boolean = pObj2Boolean(ObjValor)
      If (mbObj And mbValor) Then Return True
      If (Not mbObj And Not mbValor) Then Return True
      Return False
   End Function

   ''' <summary>
   ''' Orders True above False: only True compared with False/null gives True. When both sides
   ''' are Nothing this returns False, as they are equal.
   ''' </summary>
   Public Overrides Function SoyMayorQue(ByVal Obj As Object) As Boolean
      If IsNothing(Obj) And IsNothing(ObjValor) Then
         Return False
      ElseIf TypeOf Obj Is cDatoProceso Then
         ' Another field is compared by its held value, the same way as in SoyIgualQue.
         Return SoyMayorQue(CType(Obj, cDatoProceso).ObjValor)
      End If
      Dim mbObj As Boolean = pObj2Boolean(Obj)
      Dim mbValor As Boolean = pObj2Boolean(ObjValor)
      If (mbValor And Not mbObj) Then Return True
      Return False
   End Function


   ''' <summary>
   ''' Mirrors SoyMayorQue: the result is True only when this value is False or null and the
   ''' argument normalizes to True.
   ''' </summary>
   Public Overrides Function SoyMenorQue(ByVal Obj As Object) As Boolean
      If IsNothing(Obj) And IsNothing(ObjValor) Then
         Return False
      ElseIf TypeOf Obj Is cDatoProceso Then
         Return SoyMenorQue(CType(Obj, cDatoProceso).ObjValor)
      End If
      Dim mbObj As Boolean = pObj2Boolean(Obj)
      Dim mbValor As Boolean = pObj2Boolean(ObjValor)
      If (mbObj And Not mbValor) Then Return True
      Return False
   End Function

   Public Overrides Function CreateColumn(ByVal MiTipoDato As cCatalogFormularioTipoDatos, _
                                          ByVal MiTabla As String, _
                                          ByVal noseusa As Integer, _
                                          ByVal Null As Boolean) As Boolean
      ' The configured SQL type is used when present; otherwise the database layer's boolean
      ' column declaration is used. The column goes into the form's data table and not into
      ' MiTabla.
      Dim TipoSQL As String = MiTipoDato.TipoSQL
      If cUtilCadena.IsNull(TipoSQL) Then TipoSQL = BaseDatos.Declare_BOOLEAN_Column
      BaseDatos.AddColumn(pMiFormulario.TablaDatos, fColumnName, TipoSQL, Null)
      Return True
   End Function

End Class

''' <summary>
''' A client field built on the combo field. A held cCliente object is written by its Id, and any
''' other non-null value is handed to the combo base class.
''' </summary>
<Serializable()> Public Class cDatoProcesoCliente
   Inherits cDatoProcesoCombo

   Public Sub New(ByRef Com As cComunArea, ByVal aTipo As eTipoCampoformulario)
      MyBase.New(Com, aTipo)
   End Sub

   Public Overrides ReadOnly Property SQlQueryParam2Insert(ByVal NbColumn As String) As cQueryGen.cParam2Insert
      Get
         If ObjValor Is System.DBNull.Value Or IsNothing(ObjValor) Then
            Return New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, NbColumn)
         ElseIf TypeOf ObjValor Is cCliente Then
            Return New cQueryGen.cParam2Insert(String.Empty, DirectCast(ObjValor, cCliente).Id, cQueryGen.eTipoDato.NumericoEntero, NbColumn)
         End If
         Return MyBase.SQlQueryParam2Insert(NbColumn)
      End Get
   End Property

   Public Overrides Function CreateColumn(ByVal MiTipoDato As cCatalogFormularioTipoDatos, _
                                          ByVal MiTabla As String, _
                                          ByVal noseusa As Integer, _
                                          ByVal Null As Boolean) As Boolean
      ' The column is always declared as INT, whatever MiTipoDato holds.
      BaseDatos.AddColumn(pMiFormulario.TablaDatos, fColumnName, BaseDatos.Declare_INT_Column, Null)
      Return True
   End Function
End Class

''' <summary>
''' Holds a contact as a loaded cContacto object and writes it to SQL and XML as the contact's Id.
''' </summary>
<Serializable()> Public Class cDatoProcesoContacto
   Inherits cDatoProceso

   'Realmente el valor del dato es el contacto, 
   'pero nos quedamos el identificador.... esperando
   Protected pIDContactoValue As Integer = 0

   Public Sub New(ByRef Com As cComunArea, ByVal aTipo As eTipoCampoformulario)
      MyBase.New(Com, aTipo)
   End Sub

   Public ReadOnly Property Contacto() As cContacto
      Get
         ' Returns pObjValor converted to cContacto under late binding; this works because the
         ' setter stores only a cContacto or Nothing.
         If pObjValor Is Nothing Then Return Nothing
         Return pObjValor
      End Get
   End Property

   Public Overrides Property ObjValor() As Object
      Get
         Return pObjValor
      End Get
      Set(ByVal value As Object)
         Try
            ' Clears the id first, so it stays 0 unless a contact is actually taken or loaded
            ' below.
            pIDContactoValue = 0
            ' The previous key is captured before pObjValor is cleared, because the change test at
            ' the end needs it.
            Dim SQLprevio As String = pObj2Compare(ObjValor)

            pObjValor = Nothing
            If TypeOf (value) Is String Then
               ' "null" in any case, or blank text, clears the field. It is marked changed only if
               ' a contact was held before.
               If DirectCast(value, String).ToLower.Trim = "null" OrElse DirectCast(value, String).Trim = String.Empty Then
                  If String.Empty <> SQLprevio Then Marcar_HaCambiado()
                  Exit Property
               End If
            End If
            If Not value Is Nothing And Not value Is System.DBNull.Value Then
               ' A cContacto is stored as it is, without reloading.
               If TypeOf (value) Is cContacto Then
                  pObjValor = value
                  pIDContactoValue = CType(value, cContacto).Id
               ElseIf value > 0 Then
                  pObjValor = New cContacto(BaseDatos)
                  If DirectCast(pObjValor, cContacto).LoadXId(value.ToString) Then
                     pIDContactoValue = value
                  Else
                     pObjValor = Nothing
                  End If
               End If
            End If
            ' The key comes from the incoming value and not from what was loaded. Assigning 7 over
            ' a held contact with Id 7 gives "7" on both sides and is not a change, and an Id that
            ' fails to load still differs from an empty previous key.
            If pObj2Compare(value) <> SQLprevio Then Marcar_HaCambiado()
         Catch ex As Exception
            ' A value that cannot be compared with 0, such as non-numeric text, throws here. The
            ' field stays cleared and is not marked changed.
            TrataError(ex, "Property ObjValor")
         End Try
      End Set
   End Property

   Public Overrides ReadOnly Property SQlQueryParam2Insert(ByVal NbColumn As String) As cQueryGen.cParam2Insert
      Get
         If Contacto Is Nothing Then
            Return New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, NbColumn)
         Else
            Return New cQueryGen.cParam2Insert(String.Empty, CInt(Contacto.Id), cQueryGen.eTipoDato.NumericoEntero, NbColumn)
         End If
      End Get
   End Property

   Public Overrides Function Add2SQLCamposVista(ByVal Q As cQueryGen, _
                                                ByVal aCampo As cCatalogProcesoCampo, _
                                                ByVal aAliasAs As String) As cQueryGen.cExp
      'Veamos si se ha pedido el campo o sólo su ID
      If aCampo.Tipo Is Nothing Then
         Return MyBase.Add2SQLCamposVista(Q, aCampo, aAliasAs)
      End If

      ' The join alias is derived from the column name, for example IDCON becomes IDCON_TB, so
      ' that several contact fields in one query get distinct joins.
      Dim Alias_TB As String = pColumnName & "_TB"
      ' A LEFT JOIN keeps rows whose contact is missing or null; the ISNULL wrappers then give an
      ' empty name and surname joined by a single space.
      Q.AddJoin(New cQueryGen.cJoin(Alias_TB, "CONTACTO", cQueryGen.eTipoJoin.LEFT_JOIN)).OnCondition.Condiciones.Add( _
                New cQueryGen.cCond(New cQueryGen.cExpCol(pColumnName, , TablaDatos), _
                                    cQueryGen.eTipoCond.Igual, _
                                    New cQueryGen.cExpCol("ID", , Alias_TB)))
      Dim ExpF As New cQueryGen.cExpFuncion("&")
      ExpF.ParametrosDeFuncion.Add(New cQueryGen.cExpFuncion("ISNULL", New Object() {Alias_TB & ".NOMBRE", "''"}))
      ExpF.ParametrosDeFuncion.Add(New cQueryGen.cExp("' '"))
      ExpF.ParametrosDeFuncion.Add(New cQueryGen.cExpFuncion("ISNULL", New Object() {Alias_TB & ".APELLIDOS", "''"}))
      ExpF.AliasAs = aAliasAs
      Return Q.AddColumna(ExpF)
   End Function

   Public Overrides ReadOnly Property SQlValue(ByVal Modo As cDatoProceso.eModoSqlValue) As String
      Get
         If Contacto Is Nothing Then
            Return "NULL"
         End If
         ' The integer Id is returned as unquoted text through implicit conversion.
         Return Contacto.Id
      End Get
   End Property

   Public Overrides ReadOnly Property XMLValue() As String
      Get
         If Contacto Is Nothing Then Return String.Empty
         Return Contacto.Id
      End Get
   End Property

   Public Overrides ReadOnly Property IsNull() As Boolean
      Get
         Return ObjValor Is Nothing
      End Get
   End Property

   Public Overrides ReadOnly Property EsValido() As Boolean
      Get
         ' Reports invalid only when an id is recorded but no contact object is held.
         If ObjValor Is Nothing And pIDContactoValue > 0 Then Return False
         Return True
      End Get
   End Property

   Public Overrides Function ToString() As String
      ToString = String.Empty
      If Contacto Is Nothing Then Exit Function
      Return Contacto.ToString
   End Function

   Protected Overrides Function pObj2Compare(ByVal Obj As Object) As String
      If Obj Is System.DBNull.Value Or IsNothing(Obj) Then Return String.Empty
      ' A contact and a plain Id share one key, so an integer 7 and a contact with Id 7 compare
      ' equal; DBNull and Nothing give empty text.
      If TypeOf (Obj) Is cContacto Then Return DirectCast(Obj, cContacto).Id
      Return Obj.ToString
   End Function

   Public Overrides Function CreateColumn(ByVal MiTipoDato As cCatalogFormularioTipoDatos, _
                                          ByVal MiTabla As String, _
                                          ByVal noseusa As Integer, _
                                          ByVal Null As Boolean) As Boolean
      BaseDatos.AddColumn(pMiFormulario.TablaDatos, fColumnName, BaseDatos.Declare_INT_Column, Null)
      Return True
   End Function

End Class

''' <summary>
''' Holds an employee as a loaded cEmployee object, keyed by contract id (IDContrato) and not by a
''' person id.
''' </summary>
<Serializable()> Public Class cDatoProcesoEmpleado
   Inherits cDatoProceso

   'Realmente el valor del dato es el empleado, 
   'pero nos quedamos el identificador.... esperando
   Protected pIDContratoValue As Integer = 0

   Public Sub New(ByRef Com As cComunArea, ByVal aTipo As eTipoCampoformulario)
      MyBase.New(Com, aTipo)
   End Sub

   Public ReadOnly Property Empleado() As cEmpleado
      Get
         If pObjValor Is Nothing Then Return Nothing
         Return pObjValor
      End Get
   End Property

   ''' <summary>
   ''' Resets the recorded contract id as well, so EsValido does not report a stale id after
   ''' clearing.
   ''' </summary>
   Public Overrides Sub LimpiarDato()
      MyBase.LimpiarDato()
      pIDContratoValue = 0
   End Sub

   Public Overrides Property ObjValor() As Object
      Get
         Return pObjValor
      End Get
      Set(ByVal value As Object)
         Try
            ' The previous key is taken before the id and object are cleared, since clearing them
            ' first would always give an empty key.
            Dim SQLprevio As String = pObj2Compare(ObjValor)
            pIDContratoValue = 0
            pObjValor = Nothing
            If TypeOf (value) Is String Then
               ' "null" or blank text clears the field, and it is marked changed only if an
               ' employee was held before.
               If DirectCast(value, String).ToLower.Trim = "null" OrElse DirectCast(value, String).Trim = String.Empty Then
                  If String.Empty <> SQLprevio Then Marcar_HaCambiado()
                  Exit Property
               End If
            End If
            If Not value Is Nothing And Not value Is System.DBNull.Value Then
               If TypeOf (value) Is cEmpleado Then
                  pObjValor = value
                  pIDContratoValue = CType(value, cEmpleado).IDContrato
               ElseIf value > 0 Then
                  pObjValor = New cEmpleado(MiCom)
                  If DirectCast(pObjValor, cEmpleado).LoadXContrato(value) Then
                     pIDContratoValue = value
                  Else
                     pObjValor = Nothing
                  End If
               End If
            End If
            ' The comparison uses the incoming value, so assigning the same contract id as the
            ' held employee is not treated as a change.
            If pObj2Compare(value) <> SQLprevio Then Marcar_HaCambiado()
         Catch ex As Exception
            ' Values that cannot be compared with 0 end here, leaving the field cleared and not
            ' marked changed.
            TrataError(ex, "Property ObjValor")
         End Try
      End Set
   End Property

   Public Overrides ReadOnly Property SQlQueryParam2Insert(ByVal NbColumn As String) As cQueryGen.cParam2Insert
      Get
         If Empleado Is Nothing Then
            Return New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, NbColumn)
         Else
            Return New cQueryGen.cParam2Insert(String.Empty, CInt(Empleado.IDContrato), cQueryGen.eTipoDato.NumericoEntero, NbColumn)
         End If
      End Get
   End Property

   Public Overrides Function Add2SQLCamposVista(ByVal Q As cQueryGen, _
                                                ByVal aCampo As cCatalogProcesoCampo, _
                                                ByVal aAliasAs As String) As cQueryGen.cExp
      'Veamos si se ha pedido el campo o sólo su ID
      If aCampo.Tipo Is Nothing Then
         Return MyBase.Add2SQLCamposVista(Q, aCampo, aAliasAs)
      End If

      Dim Alias_TB As String = pColumnName & "_TB"
      ' Joins VIEW_MASTER on its CONTRATO column, not on ID, because the stored value is a
      ' contract id.
      Q.AddJoin(New cQueryGen.cJoin(Alias_TB, "VIEW_MASTER", cQueryGen.eTipoJoin.LEFT_JOIN)).OnCondition.Condiciones.Add( _
                New cQueryGen.cCond(New cQueryGen.cExpCol(pColumnName, , TablaDatos), _
                                    cQueryGen.eTipoCond.Igual, _
                                    New cQueryGen.cExpCol("CONTRATO", , Alias_TB)))
      ' Builds NOMBRE, a space and APELLIDOS, with each part turned to empty text by ISNULL when
      ' the joined row is missing.
      Dim ExpF As New cQueryGen.cExpFuncion("&")
      ExpF.ParametrosDeFuncion.Add(New cQueryGen.cExpFuncion("ISNULL", New Object() {Alias_TB & ".NOMBRE", "''"}))
      ExpF.ParametrosDeFuncion.Add(New cQueryGen.cExp("' '"))
      ExpF.ParametrosDeFuncion.Add(New cQueryGen.cExpFuncion("ISNULL", New Object() {Alias_TB & ".APELLIDOS", "''"}))
      ExpF.AliasAs = aAliasAs
      Return Q.AddColumna(ExpF)
   End Function

   Public Overrides ReadOnly Property SQlValue(ByVal Modo As cDatoProceso.eModoSqlValue) As String
      Get
         If Empleado Is Nothing Then
            Return "NULL"
         End If
         Return Empleado.IDContrato
      End Get
   End Property

   Public Overrides ReadOnly Property XMLValue() As String
      Get
         If Empleado Is Nothing Then Return String.Empty
         Return Empleado.IDContrato
      End Get
   End Property

   Public Overrides ReadOnly Property pObj2JSvalue() As Object
      Get
         ' JavaScript gets Nothing for no employee, and the contract id otherwise.
         If Empleado Is Nothing Then Return Nothing
         Return Empleado.IDContrato
      End Get
   End Property

   Public Overrides ReadOnly Property IsNull() As Boolean
      Get
         Return ObjValor Is Nothing
      End Get
   End Property

   Public Overrides ReadOnly Property EsValido() As Boolean
      Get
         ' Reports invalid only when a contract id is recorded but no employee object is held.
         If ObjValor Is Nothing And pIDContratoValue > 0 Then Return False
         Return True
      End Get
   End Property

   Public Overrides Function ToString() As String
      ToString = String.Empty
      If Empleado Is Nothing Then Exit Function
      ' Displays the employee's full name, while SQL and XML carry the contract id.
      Return Empleado.NombreCompleto
   End Function

   Protected Overrides Function pObj2Compare(ByVal Obj As Object) As String
      If Obj Is System.DBNull.Value Or IsNothing(Obj) Then Return String.Empty
      ' An employee and a bare contract id share one key, so they compare equal when the ids
      ' match.
      If TypeOf (Obj) Is cEmpleado Then Return DirectCast(Obj, cEmpleado).IDContrato
      Return Obj.ToString
   End Function

   Public Overrides Function CreateColumn(ByVal MiTipoDato As cCatalogFormularioTipoDatos, _
                                          ByVal MiTabla As String, _
                                          ByVal noseusa As Integer, _
                                          ByVal Null As Boolean) As Boolean
      BaseDatos.AddColumn(pMiFormulario.TablaDatos, fColumnName, BaseDatos.Declare_INT_Column, Null)
      Return True
   End Function
End Class

''' <summary>
''' Date-only field. SQL, XML and JavaScript all use yyyyMMdd, and an empty cALVAVEXFecha is written
''' as NULL or empty text.
''' </summary>
<Serializable()> Public Class cDatoProcesoFecha
   Inherits cDatoProcesoFechaBase


   Public Sub New(ByRef Com As cComunArea, ByVal aTipo As eTipoCampoformulario)
      MyBase.New(Com, aTipo)
   End Sub

   ''' <summary>
   ''' Every assignment, including Nothing or DBNull, is wrapped in a new cALVAVEXFecha using the
   ''' user's date format and culture. An empty date is therefore usually a cALVAVEXFecha whose
   ''' IsNothing is True, not Nothing itself.
   ''' </summary>
   Public Overrides Property ObjValor() As Object
      Get
         Return pObjValor
      End Get
      Set(ByVal value As Object)
         Dim SQLprevio As Object = pObjValor
         pObjValor = New cALVAVEXFecha(value, MiCom.FormatoFecha, MiCom.MiEmpleadoObject.CultureInfo)
         ' The raw incoming value is compared with the previously stored object. Both go
         ' through pObj2Compare, so a Date, a cALVAVEXFecha and a yyyyMMdd string for the same day
         ' count as equal.
         If pObj2Compare(value) <> pObj2Compare(SQLprevio) Then Marcar_HaCambiado()
      End Set
   End Property

   Public Overrides ReadOnly Property IsNull() As Boolean
      Get
         ' DBNull, Nothing and an empty cALVAVEXFecha all count as null. Any other object type
         ' counts as non-null.
         If ObjValor Is System.DBNull.Value OrElse
            IsNothing(ObjValor) Then Return True

         If TypeOf (ObjValor) Is cALVAVEXFecha Then
            Return CType(ObjValor, cALVAVEXFecha).IsNothing
         End If

         Return False
      End Get
   End Property

   Public Overrides ReadOnly Property SQlQueryParam2Insert(ByVal NbColumn As String) As cQueryGen.cParam2Insert
      Get
         If ObjValor Is System.DBNull.Value OrElse
            IsNothing(ObjValor) Then _
            Return New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, NbColumn)

         If TypeOf (ObjValor) Is cALVAVEXFecha Then
            Dim mOValor As cALVAVEXFecha = CType(ObjValor, cALVAVEXFecha)
            If mOValor.IsNothing Then Return New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, NbColumn)
            ' The eight-digit yyyyMMdd text is parsed with CInt, so the date is stored as an
            ' integer in a numeric column.
            Return New cQueryGen.cParam2Insert(String.Empty, CInt(mOValor.ToString("yyyyMMdd")), cQueryGen.eTipoDato.NumericoEntero, NbColumn)
         Else
            ' A held value that is not a cALVAVEXFecha is written as NULL and not converted.
            Return New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, NbColumn)
         End If
      End Get
   End Property

   Public Overrides ReadOnly Property SQlValue(ByVal Modo As cDatoProceso.eModoSqlValue) As String
      Get
         If ObjValor Is System.DBNull.Value OrElse
            IsNothing(ObjValor) Then _
            Return "NULL"

         If TypeOf (ObjValor) Is cALVAVEXFecha Then
            Dim fechaInternacional As cALVAVEXFecha = CType(ObjValor, cALVAVEXFecha)
            If fechaInternacional.IsNothing Then Return "NULL"
            ' The literal is the unquoted yyyyMMdd digits, matching the integer used by
            ' SQlQueryParam2Insert.
            Return fechaInternacional.ToString("yyyyMMdd")
         Else
            Return "NULL"
         End If
      End Get
   End Property

   Public Overrides ReadOnly Property XMLValue() As String
      Get
         If ObjValor Is System.DBNull.Value OrElse
            IsNothing(ObjValor) Then _
            Return String.Empty

         If TypeOf (ObjValor) Is cALVAVEXFecha Then
            Dim fechaInternacional As cALVAVEXFecha = CType(ObjValor, cALVAVEXFecha)
            If fechaInternacional.IsNothing Then Return String.Empty
            Return fechaInternacional.ToString("yyyyMMdd")
         Else
            Return String.Empty
         End If
      End Get
   End Property

   Public Overrides ReadOnly Property pObj2JSvalue() As Object
      Get
         If ObjValor Is System.DBNull.Value OrElse
            IsNothing(ObjValor) Then _
            Return Nothing

         If TypeOf (ObjValor) Is cALVAVEXFecha Then
            Dim mOValor As cALVAVEXFecha = CType(ObjValor, cALVAVEXFecha)

            If mOValor.IsNothing Then Return Nothing
            ' JavaScript receives the yyyyMMdd digits as a Long number, not as a string.
            Return CLng(mOValor.ToString("yyyyMMdd"))
         Else
            Return Nothing
         End If
      End Get
   End Property

   Public Overrides ReadOnly Property StrXMLAjaxValue2CorrectObject(ByVal aStr As String) As Object
      Get
         Return MyBase.StrXMLAjaxValue2CorrectObject(aStr)
      End Get
   End Property

   Public Overrides Function ToString() As String
      ' Display shows only the date part, passing False to ToStringSoloFecha.
      Return ToStringSoloFecha(False)
   End Function

   Public Overrides Function ToStringSoloHora(ByVal ConvertirAZonaHoraria As Boolean) As String
      ' A date-only field has no time part, so a fixed midnight text is returned whatever the
      ' argument.
      Return "00:00"
   End Function

   Public Overrides Function ToStringSoloHoraConSegundos(ByVal ConvertirAZonaHoraria As Boolean) As String
      Return "00:00:00"
   End Function

   Protected Overrides Function pObj2Compare(ByVal Obj As Object) As String
      ' DBNull reaches the last branch, and its ToString is empty text, so it also gives an empty
      ' key.
      If Obj Is Nothing Then Return String.Empty
      If TypeOf (Obj) Is cALVAVEXFecha Then
         Dim mFecha As cALVAVEXFecha = Obj
         If mFecha.IsNothing Then Return String.Empty
         Return mFecha.ToString("yyyyMMdd")
      ElseIf TypeOf (Obj) Is Date Then
         Dim mInternationalDate As Date = CDate(Obj)
         ' A Date equal to its default value is treated as empty, like an empty cALVAVEXFecha.
         If mInternationalDate = Nothing Then Return String.Empty
         Return mInternationalDate.ToString("yyyyMMdd")
      Else
         ' A string equal to Date.MinValue in yyyyMMdd form also counts as empty, so it matches
         ' an empty cALVAVEXFecha.
         If Obj.ToString = Date.MinValue.ToString("yyyyMMdd") Then Return String.Empty
         Return Obj.ToString
      End If
   End Function

   Public Overrides Function Clonar() As cDatoProceso
      ' Because empty dates are normally stored as a cALVAVEXFecha object, the re-wrap branch runs
      ' for them too. Assigning through ObjValor runs the clone's own setter.
      Dim mDP As cDatoProceso = MyBase.Clonar
      If mDP.ObjValor Is Nothing Then
         Clonar = mDP
      Else
         mDP.ObjValor = New cALVAVEXFechaHora(Fecha)
         Clonar = mDP
      End If
   End Function

   Public Overrides Function CreateColumn(ByVal MiTipoDato As cCatalogFormularioTipoDatos, _
                                          ByVal MiTabla As String, _
                                          ByVal noseusa As Integer, _
                                          ByVal Null As Boolean) As Boolean
      Dim TipoSQL As String = MiTipoDato.TipoSQL
      ' Without a configured SQL type, the database layer's date column declaration is used.
      If cUtilCadena.IsNull(TipoSQL) Then TipoSQL = BaseDatos.Declare_CIBFECHA_Column
      BaseDatos.AddColumn(pMiFormulario.TablaDatos, fColumnName, TipoSQL, Null)
      Return True
   End Function

End Class
