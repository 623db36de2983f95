' Gives the form designer its catalog reads and writes as Shared methods. Each one takes the
' shared cComunArea, gets a cQueryGen from its BaseDatos and points it at a table named by its
' DataModel. The Get methods build a select and return the cSelect_ for a data source; several
' open the database first and close it in Finally, and several log any error through
' TrataErrorSTATIC and return Nothing. The calculation helpers instead fill a cQueryGen that the
' caller passes ByRef: ExistsCalculo runs its query, while UpdateCalculo, InsertCalculo and
' DeleteCalculo leave their statements for the caller to run. Most name lookups lower both the
' column and the trimmed argument, so the case and outer spaces of arguments do not affect
' matching.
Imports _Comunes.cUtilDll
Imports _Comunes
Imports _Comunes.cBaseDatos

''' <summary>
''' Holds no fields, so nothing carries over between calls. All working state lives in the
''' cComunArea and in the query generators that each method creates or receives.
''' </summary>
Public Class cSQLDesigner
   '********************************************************************************************************************************************************************
   ' FUNCIONES: Se usan desde ObjectDataSource o SqlDataSource
   '********************************************************************************************************************************************************************
#Region "FUNCIONES GET PARA SqlDataSource/ObjectDataSource"


   ''' <summary>
   ''' Maps a short type code to one table and one css column, giving the values for a css-class
   ''' list. "ED" reads cssclass from the element design table with no filter. "C", "L" and "TD"
   ''' read VALOR from property tables where the lowered PROPIEDAD equals "cssclass",
   ''' "cssclass_label" or "dropdown_cssclass". "BL" and "TAB" read cssclass from
   ''' CATALOGFORMULARIOTAB rows whose TIPO is 1 or 0.
   ''' </summary>
   Public Shared Function GetListaCss(ByRef ccom As cComunArea, ByVal type As String) As cSelect_
      ' ccom is read here, before the Try, so a Nothing ccom throws to the caller instead of
      ' coming back as Nothing.
      Dim MyDB As cbasedatos = ccom.BaseDatos
      Try
         Dim Q As cQueryGen = MyDB.NewQueryGenerator
         Dim EXP As cQueryGen.cExpCol
         ' Each branch sets Q.Table and EXP and adds at most one condition, with a single
         ' parameter named "p". Any other code returns Nothing at once, the same value the Catch
         ' returns, so a caller cannot tell an unknown code from a failed query.
         Select Case type
            Case "ED"
               Q.Table = ccom.DataModel.CATALOGFORMULARIODESIGNERELEMENTODISENO
               EXP = New cQueryGen.cExpCol("cssclass")
            Case "C"
               Q.Table = ccom.DataModel.CATALOGFORMULARIODESIGNER_PA
               EXP = New cQueryGen.cExpCol("valor")
               Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("PROPIEDAD"), cQueryGen.eTipoCond.Igual, Q.AddParam(New cQueryGen.cParam("p", "cssclass", cQueryGen.eTipoDato.texto))))
            Case "L"
               Q.Table = ccom.DataModel.CATALOGFORMULARIODESIGNER_PA
               EXP = New cQueryGen.cExpCol("valor")
               Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("PROPIEDAD"), cQueryGen.eTipoCond.Igual, Q.AddParam(New cQueryGen.cParam("p", "cssclass_label", cQueryGen.eTipoDato.texto))))
            Case "BL"
               Q.Table = ccom.DataModel.CATALOGFORMULARIOTAB
               EXP = New cQueryGen.cExpCol("cssclass")
               Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("TIPO"), cQueryGen.eTipoCond.Igual, Q.AddParam(New cQueryGen.cParam("p", 1, cQueryGen.eTipoDato.entero))))
            Case "TAB"
               Q.Table = ccom.DataModel.CATALOGFORMULARIOTAB
               EXP = New cQueryGen.cExpCol("cssclass")
               Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("TIPO"), cQueryGen.eTipoCond.Igual, Q.AddParam(New cQueryGen.cParam("p", 0, cQueryGen.eTipoDato.entero))))
            Case "TD"
               Q.Table = ccom.DataModel.CATALOGFORMULARIOTIPODATOS_PA
               EXP = New cQueryGen.cExpCol("valor")
               Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("PROPIEDAD"), cQueryGen.eTipoCond.Igual, Q.AddParam(New cQueryGen.cParam("p", "dropdown_cssclass", cQueryGen.eTipoDato.texto))))
            Case Else
               Return Nothing
         End Select
         ' The same EXP is the only column and also the sort key, and Distinct folds repeated
         ' names. For example, three elements that share "btn" give one "btn" row, placed in
         ' sorted order.
         Q.TipoOperacion = cQueryGen.eTipoOperacion.Seleccion
         Q.Distinct = True
         Q.Columnas.Add(EXP)
         Q.OrderBy.Add(EXP)
         Q.DbgTipo = CDebugItem.eTipoCodigo.SELECT_TABLA
         Q.DbgInfo = ccom.DbgInfo("SELECT", "CARGA_CSS")

         Return Q.Build_And_Execute_Select
      Catch ex As Exception
         If ccom IsNot Nothing Then cClaseBase.TrataErrorSTATIC(ex, ccom, "SQLDESIGNER_GetListaCSS")
         Return Nothing
      End Try

   End Function

   ''' <summary>
   ''' Lists form names from the annex table, compared with Tercio against the trimmed, lowered
   ''' value wrapped in % signs; " Alta " becomes "%alta%". When nbtabla is given, the lowered
   ''' TABLAANEXA must also equal it trimmed and lowered, joined with AND. A Nothing value throws
   ''' inside the Try and comes back as Nothing.
   ''' </summary>
   Public Shared Function GetFormsTable(ByRef ccom As cComunArea, ByVal nbtabla As String, ByVal value As String) As cSelect_

      Dim myDB As cbasedatos = ccom.BaseDatos
      Try
         ' Abrir pairs with Cerrar in the Finally block, so the database is closed on both return
         ' paths, including the Nothing returned after an error.
         myDB.Abrir()
         Dim Q As cQueryGen = myDB.NewQueryGenerator
         Dim EXP As New cQueryGen.cExpCol("CATALOGFORMULARIODESIGNER")
         Q.TipoOperacion = cQueryGen.eTipoOperacion.Seleccion
         Q.Table = ccom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA

         Dim p As New cQueryGen.cParam("pCFD", "%" & value.ToLower.Trim & "%", cQueryGen.eTipoDato.texto)
         Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("CATALOGFORMULARIODESIGNER"), cQueryGen.eTipoCond.Tercio, Q.AddParam(p)))

         If cUtilCadena.IsNotNull(nbtabla) Then
            Dim p2 As New cQueryGen.cParam("pTA", nbtabla.ToLower.Trim, cQueryGen.eTipoDato.texto)
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("TABLAANEXA"), cQueryGen.eTipoCond.Igual, Q.AddParam(p2)))
            Q.WhereCondition.Booleancond = cQueryGen.eBooleanCond.OPAnd
         End If

         Q.Columnas.Add(EXP)
         Q.OrderBy.Add(EXP)
         Q.DbgTipo = CDebugItem.eTipoCodigo.SELECT_TABLA
         Q.DbgInfo = ccom.DbgInfo("SELECT", "CARGA_FORMS_MISMATABLA")

         Return Q.Build_And_Execute_Select
      Catch ex As Exception
         If ccom IsNot Nothing Then cClaseBase.TrataErrorSTATIC(ex, ccom, "SQLDESIGNER_GetListaCampos")
         Return Nothing
      Finally
         If myDB IsNot Nothing Then
            myDB.Cerrar()
         End If
      End Try
   End Function

   ''' <summary>
   ''' Returns every form name in the annex table, unfiltered and sorted by name. No Distinct is
   ''' set, so there is one entry per row of that table.
   ''' </summary>
   Public Shared Function GetListaForms(ByRef cCom As cComunArea) As cSelect_

      Dim myDB As cbasedatos = cCom.BaseDatos
      Try
         myDB.Abrir()
         Dim Q As cQueryGen = myDB.NewQueryGenerator
         Dim EXP As New cQueryGen.cExpCol("CATALOGFORMULARIODESIGNER")
         Q.TipoOperacion = cQueryGen.eTipoOperacion.Seleccion
         Q.Table = cCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA
         Q.Columnas.Add(EXP)
         Q.OrderBy.Add(EXP)
         Q.DbgTipo = CDebugItem.eTipoCodigo.SELECT_TABLA
         Q.DbgInfo = cCom.DbgInfo("SELECT", "CARGA_FORMS")

         Return Q.Build_And_Execute_Select
      Catch ex As Exception
         If cCom IsNot Nothing Then cClaseBase.TrataErrorSTATIC(ex, cCom, "SQLDESIGNER_GetListaCampos")
         Return Nothing
      Finally
         If myDB IsNot Nothing Then
            myDB.Cerrar()
         End If
      End Try
   End Function

   ''' <summary>
   ''' Returns CAMPO and TITULO for the fields of one form. Both the NOMBRE column and the trimmed
   ''' argument are lowered, so "Clientes.Alta" and "clientes.alta " find the same rows. A Nothing
   ''' nbform fails inside the Try and yields Nothing.
   ''' </summary>
   Public Shared Function GetListaCampos(ByRef cCom As cComunArea, ByVal nbform As String) As cSelect_

      Dim myDB As cbasedatos = cCom.BaseDatos
      Try
         myDB.Abrir()
         Dim Q As cQueryGen = myDB.NewQueryGenerator
         Q.TipoOperacion = cQueryGen.eTipoOperacion.Seleccion
         Q.Table = cCom.DataModel.CATALOGFORMULARIODESIGNER
         Q.Columnas.Add(New cQueryGen.cExpCol("CAMPO"))
         Q.Columnas.Add(New cQueryGen.cExpCol("TITULO"))

         Dim p As New cQueryGen.cParam("pForm", nbform.ToLower.Trim, cQueryGen.eTipoDato.texto)
         Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("NOMBRE"), cQueryGen.eTipoCond.Igual, Q.AddParam(p)))
         Q.OrderBy.Add(New cQueryGen.cExpCol("NOMBRE"))
         Q.DbgTipo = CDebugItem.eTipoCodigo.SELECT_TABLA
         Q.DbgInfo = cCom.DbgInfo("SELECT", "CARGA_CAMPOS_FORM")

         Return Q.Build_And_Execute_Select
      Catch ex As Exception
         If cCom IsNot Nothing Then cClaseBase.TrataErrorSTATIC(ex, cCom, "SQLDESIGNER_GetListaCampos")
         Return Nothing
      Finally
         If myDB IsNot Nothing Then
            myDB.Cerrar()
         End If
      End Try
   End Function

   'Obtiene las tablas anexas ligadas a un formulario
   Public Shared Function GetFormLists(ByRef cCom As cComunArea) As cSelect_
      ' Passes an empty filter, which the other overload treats as no WHERE condition at all, so
      ' every annex table comes back with its form.
      Return GetFormLists(cCom, String.Empty)
   End Function

   Public Shared Function GetFormLists(ByRef cCom As cComunArea, ByVal filter As String) As cSelect_
      Dim myDB As cbasedatos = cCom.BaseDatos
      Try
         myDB.Abrir()
         Dim Q As cQueryGen = myDB.NewQueryGenerator
         Q.TipoOperacion = cQueryGen.eTipoOperacion.Seleccion
         Q.Table = cCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA
         Q.Columnas.Add(New cQueryGen.cExpCol("TABLAANEXA"))
         Q.Columnas.Add(New cQueryGen.cExpCol("CATALOGFORMULARIODESIGNER"))

         ' VB's Trim returns an empty string for Nothing as well as for blank text, so Nothing, ""
         ' and "  " all skip the filter. Otherwise the "%filter%" parameter is registered once
         ' through AddParam and reused for the second condition. The two conditions are joined
         ' with OR, one on the table name and one on the form name.
         If Trim(filter) <> String.Empty Then
            Dim p As New cQueryGen.cParam("P1", "%" & filter.ToLower.Trim & "%", cQueryGen.eTipoDato.texto)
            Q.WhereCondition.Booleancond = cQueryGen.eBooleanCond.OPOr
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("TABLAANEXA"), cQueryGen.eTipoCond.Tercio, Q.AddParam(p)))
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("CATALOGFORMULARIODESIGNER"), cQueryGen.eTipoCond.Tercio, p))
         End If

         Q.OrderBy.Add(New cQueryGen.cExpCol("TABLAANEXA"))
         Q.OrderBy.Add(New cQueryGen.cExpCol("CATALOGFORMULARIODESIGNER"))
         Q.DbgTipo = CDebugItem.eTipoCodigo.SELECT_TABLA
         Q.DbgInfo = cCom.DbgInfo("SELECT", "CARGA_TABLAS_FORM")

         Return Q.Build_And_Execute_Select
      Catch ex As Exception
         If cCom IsNot Nothing Then cClaseBase.TrataErrorSTATIC(ex, cCom, "SQLDESIGNER_GetformLists")
         Return Nothing
      Finally
         If myDB IsNot Nothing Then
            myDB.Cerrar()
         End If
      End Try
   End Function

   'Obtiene las tablas anexas que son responsive
   Public Shared Function GetFormResponsive(ByRef cCom As cComunArea, ByVal filter As String) As cSelect_
      ' Returns form name and PROPIEDAD from the annex property table for rows whose PROPIEDAD is
      ' "responsive" and whose VALOR is '1'. These rows can be narrowed to form names compared
      ' with Tercio against "%filter%". Unlike the property lookups in GetListaCss, PROPIEDAD is
      ' compared here without lowering.
      Dim myDB As cbasedatos = cCom.BaseDatos
      Try
         myDB.Abrir()
         Dim Q As cQueryGen = cCom.BaseDatos.NewQueryGenerator
         Q.TipoOperacion = cQueryGen.eTipoOperacion.Seleccion
         Q.Table = cCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA_PA
         Q.Columnas.Add(New cQueryGen.cExpCol("CATALOGFORMULARIODESIGNER"))
         Q.Columnas.Add(New cQueryGen.cExpCol("PROPIEDAD"))

         ' OPAnd is set only on this branch, and the two conditions added below are appended
         ' whether or not the filter was added.
         If Trim(filter) <> String.Empty Then
            Dim p2 As New cQueryGen.cParam("P1", "%" & filter.ToLower.Trim & "%", cQueryGen.eTipoDato.texto)
            Q.WhereCondition.Booleancond = cQueryGen.eBooleanCond.OPAnd
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("CATALOGFORMULARIODESIGNER"), cQueryGen.eTipoCond.Tercio, Q.AddParam(p2)))
         End If

         'Cargamos las tablas anexas con la propiedad responsive
         Dim p As New cQueryGen.cParam("pResp", "responsive", cQueryGen.eTipoDato.texto)
         Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("PROPIEDAD", cQueryGen.eTipoCond.Igual, Q.AddParam(p)))

         ' VALOR is given the ready-quoted literal '1' rather than a parameter.
         Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("VALOR", cQueryGen.eTipoCond.Igual, "'1'"))


         Q.OrderBy.Add(New cQueryGen.cExpCol("CATALOGFORMULARIODESIGNER"))
         Q.DbgTipo = CDebugItem.eTipoCodigo.SELECT_TABLA
         Q.DbgInfo = cCom.DbgInfo("SELECT", "CARGA_TABLAS_FORM_RESPONSIVE")

         Return Q.Build_And_Execute_Select
      Catch ex As Exception
         If cCom IsNot Nothing Then cClaseBase.TrataErrorSTATIC(ex, cCom, "SQLDESIGNER_GetformResponsive")
         Return Nothing
      Finally
         If myDB IsNot Nothing Then
            myDB.Cerrar()
         End If
      End Try
   End Function

   'Obtiene el xml de un formulario/ tabla anexa
   Public Shared Function XMLBBDDResponsive(ByVal micom As cComunArea, ByVal nbform As String) As String
      ' Reads the xml column of the schema-file row whose lowered Nombre equals the trimmed,
      ' lowered form name plus ".xml"; " Clientes.Alta" looks up "clientes.alta.xml". If there is
      ' no row, or no xml column, the method returns the localized "XML No Disponible" text
      ' instead of Nothing. The query runs outside any Try, so its errors reach the caller.
      Dim Q As cQueryGen = micom.BaseDatos.NewQueryGenerator
      Q.Table = micom.DataModel.SYS_ESQUEMAXML_ARCHIVO
      Q.TipoOperacion = cQueryGen.eTipoOperacion.Seleccion

      Dim p As New cQueryGen.cParam("PCFD", nbform.ToLower.Trim & ".xml", cQueryGen.eTipoDato.texto)

      Q.Columnas.Add(New cQueryGen.cExpCol("xml"))
      Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("Nombre"), cQueryGen.eTipoCond.Igual, Q.AddParam(p)))
      Q.DbgTipo = CDebugItem.eTipoCodigo.SELECT_TABLA
      Q.DbgInfo = micom.DbgInfo("SELECT", "READ_XML")
      Dim scv As cSelect_ = Q.Build_And_Execute_Select()

      ' The Try starts only once scv exists, so the Finally block always has a reader to close on
      ' both return branches.
      Try
         If scv.EOF Then
            Return micom.GetWord("XML No Disponible")
         Else
            Return scv.CampoSiExiste("xml", micom.GetWord("XML No Disponible"))
         End If
      Finally
         scv.Close()
      End Try

   End Function

    'Obtiene el xml de la propiedad avanzada de una tabla anexa
    Public Shared Function XMLBBDDPA(ByVal micom As cComunArea, ByVal nbform As String) As String
        ' Follows the same pattern as XMLBBDDResponsive, but reads EsquemaXML from the annex
        ' table, keyed by the trimmed, lowered form name with no ".xml" suffix. The same localized
        ' text covers a missing row or a missing column.
        Dim Q As cQueryGen = micom.BaseDatos.NewQueryGenerator
        Q.Table = micom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA
        Q.TipoOperacion = cQueryGen.eTipoOperacion.Seleccion

        Dim p As New cQueryGen.cParam("PCFD", nbform.ToLower.Trim, cQueryGen.eTipoDato.texto)

        Q.Columnas.Add(New cQueryGen.cExpCol("EsquemaXML"))
        Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("CATALOGFORMULARIODESIGNER"), cQueryGen.eTipoCond.Igual, Q.AddParam(p)))
        Q.DbgTipo = CDebugItem.eTipoCodigo.SELECT_TABLA
        Q.DbgInfo = micom.DbgInfo("SELECT", "READ_XML")
        Dim scv As cSelect_ = Q.Build_And_Execute_Select()

        Try
            If scv.EOF Then
                Return micom.GetWord("XML No Disponible")
            Else
                Return scv.CampoSiExiste("EsquemaXML", micom.GetWord("XML No Disponible"))
            End If
        Finally
            scv.Close()
        End Try
    End Function

   '******************************************************************************************--
   '--  BUSCA RECORDSET DE UN CALCULO SEGUN SU CLAVE PRIMARIA
   '******************************************************************************************--
   Public Shared Function ExistsCalculo(ByVal MiCom As cComunArea, ByRef Q As _Comunes.cQueryGen, ByVal form As String, ByVal Campo As String, ByVal Tipo As cFormularioEventoCampo.eTipoEventoCampo) As Boolean

      ' Configures the caller's Q as a select on the calculation table and runs it. It returns
      ' True when a row matches the key of form, field and event type. Form and field are lowered
      ' on both sides, and TIPO is compared to the enum's integer. Parameters go into Q.Parameters
      ' and are referenced through cExpParameter instead of AddParam.
      Q.Table = MiCom.DataModel.CATALOGFORMULARIODESIGNERCALCULO
      Q.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Seleccion

      Dim pForm As New _Comunes.cQueryGen.cParam("PCFD", form.ToLower.Trim, _Comunes.cQueryGen.eTipoDato.texto)
      Dim pCampo As New _Comunes.cQueryGen.cParam("PC", Campo.ToLower.Trim, _Comunes.cQueryGen.eTipoDato.texto)
      Dim pTip As New _Comunes.cQueryGen.cParam("PTIPO", CInt(Tipo), _Comunes.cQueryGen.eTipoDato.entero)

      Q.Parameters.Add(pForm)
      Q.Parameters.Add(pCampo)
      Q.Parameters.Add(pTip)

      Q.Columnas.Add(New _Comunes.cQueryGen.cExpCol("CATALOGFORMULARIODESIGNER"))
      Q.WhereCondition.Booleancond = _Comunes.cQueryGen.eBooleanCond.OPAnd
      Q.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpColToLower("CATALOGFORMULARIODESIGNER"), _Comunes.cQueryGen.eTipoCond.Igual, New _Comunes.cQueryGen.cExpParameter(pForm)))
      Q.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpColToLower("CAMPO"), _Comunes.cQueryGen.eTipoCond.Igual, New _Comunes.cQueryGen.cExpParameter(pCampo)))
      Q.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpCol("TIPO"), _Comunes.cQueryGen.eTipoCond.Igual, New _Comunes.cQueryGen.cExpParameter(pTip)))

      ' Only EOF is checked, so several rows under one key still give a single True. The reader is
      ' closed in Finally even if the check throws.
      Dim SRow As _Comunes.cSelect_ = Q.Build_And_Execute_Select
      Try
         Return SRow.EOF = False
      Finally
         SRow.Close()
      End Try

   End Function

   '******************************************************************************************--
   '--  UPDATE CALCULO
   '******************************************************************************************--
   Public Shared Sub UpdateCalculo(ByVal MiCom As cComunArea, ByRef Q As _Comunes.cQueryGen, ByVal form As String, ByVal Campo As String, ByVal Calc As String, ByVal Tipo As cFormularioEventoCampo.eTipoEventoCampo)

      ' Only prepares Q as an UPDATE that sets CALCULO on the row keyed by the lowered form, the
      ' lowered field and the integer type. Nothing is executed here, so the caller must run Q
      ' afterwards. Each call appends to Q's Values, Parameters and conditions. Q should therefore
      ' be a generator that no other helper has filled, such as the one ExistsCalculo used;
      ' otherwise its earlier entries stay in those lists.
      Q.Table = MiCom.DataModel.CATALOGFORMULARIODESIGNERCALCULO

      Dim pForm As New _Comunes.cQueryGen.cParam("PCFD", form.ToLower.Trim, _Comunes.cQueryGen.eTipoDato.texto)
      Dim pCampo As New _Comunes.cQueryGen.cParam("PCAMPO", Campo.ToLower.Trim, _Comunes.cQueryGen.eTipoDato.texto)
      Dim pTipo As New _Comunes.cQueryGen.cParam("PTIPO", CInt(Tipo), _Comunes.cQueryGen.eTipoDato.entero)
      ' cParam2Insert carries the target column name "CALCULO", which ties this value to that
      ' column in the SET part, apart from the WHERE parameters.
      Dim pCalc As New _Comunes.cQueryGen.cParam2Insert("PCALC", Calc, _Comunes.cQueryGen.eTipoDato.memo, "CALCULO")

      Q.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Update
      Q.Values.Add(pCalc)
      Q.Parameters.Add(pForm)
      Q.Parameters.Add(pCampo)
      Q.Parameters.Add(pTipo)
      Q.WhereCondition.Booleancond = _Comunes.cQueryGen.eBooleanCond.OPAnd
      Q.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpColToLower("CATALOGFORMULARIODESIGNER"), _Comunes.cQueryGen.eTipoCond.Igual, New _Comunes.cQueryGen.cExpParameter(pForm)))
      Q.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpColToLower("CAMPO"), _Comunes.cQueryGen.eTipoCond.Igual, New _Comunes.cQueryGen.cExpParameter(pCampo)))
      Q.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpCol("TIPO"), _Comunes.cQueryGen.eTipoCond.Igual, New _Comunes.cQueryGen.cExpParameter(pTipo)))

   End Sub


   '******************************************************************************************--
   '--  INSERT CALCULO
   '******************************************************************************************--

   Public Shared Sub InsertCalculo(ByVal MiCom As cComunArea, ByRef Q As _Comunes.cQueryGen, ByVal form As String, ByVal Campo As String, ByVal Calc As String, ByVal Tipo As cFormularioEventoCampo.eTipoEventoCampo)

      ' Prepares Q as an insert of one calculation row without executing it. Each of the four
      ' values carries its column name, and they are added in the order form, field, type,
      ' formula. The form is stored trimmed and lowered, and the type as the enum's integer. No
      ' existence check happens here.
      Q.Table = MiCom.DataModel.CATALOGFORMULARIODESIGNERCALCULO
      Dim pForm As New _Comunes.cQueryGen.cParam2Insert("PCFD", form.ToLower.Trim, _Comunes.cQueryGen.eTipoDato.texto, "CATALOGFORMULARIODESIGNER")
      ' Campo is stored trimmed but with its original case, unlike form. Exists, Update and
      ' Delete still find it because they lowercase the CAMPO column.
      Dim pCampo As New _Comunes.cQueryGen.cParam2Insert("PCAMPO", Campo.Trim, _Comunes.cQueryGen.eTipoDato.texto, "CAMPO")
      Dim pTipo As New _Comunes.cQueryGen.cParam2Insert("PTIPO", CInt(Tipo), _Comunes.cQueryGen.eTipoDato.entero, "TIPO")
      Dim pCALC As New _Comunes.cQueryGen.cParam2Insert("PCALC", Calc, _Comunes.cQueryGen.eTipoDato.memo, "CALCULO")

      'Continua con inserção
      Q.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Insercion

      Q.Values.Add(pForm)
      Q.Values.Add(pCampo)
      Q.Values.Add(pTipo)
      Q.Values.Add(pCALC)

   End Sub

   '******************************************************************************************--
   '--  DELETE CALCULO
   '******************************************************************************************--

   Public Shared Sub DeleteCalculo(ByVal MiCom As cComunArea, ByRef Q As _Comunes.cQueryGen, ByVal form As String, ByVal Campo As String, ByVal Tipo As cFormularioEventoCampo.eTipoEventoCampo)
      Q.Table = MiCom.DataModel.CATALOGFORMULARIODESIGNERCALCULO
      Dim pForm As New _Comunes.cQueryGen.cParam("PCFD", form.ToLower.Trim, _Comunes.cQueryGen.eTipoDato.texto)
      Dim pCampo As New _Comunes.cQueryGen.cParam("PCAMPO", Campo.ToLower.Trim, _Comunes.cQueryGen.eTipoDato.texto)

      Q.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Eliminacion
      Q.Parameters.Add(pForm)
      Q.Parameters.Add(pCampo)
      Q.WhereCondition.Booleancond = _Comunes.cQueryGen.eBooleanCond.OPAnd
      Q.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpColToLower("CATALOGFORMULARIODESIGNER"), _Comunes.cQueryGen.eTipoCond.Igual, New _Comunes.cQueryGen.cExpParameter(pForm)))
      Q.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpColToLower("CAMPO"), _Comunes.cQueryGen.eTipoCond.Igual, New _Comunes.cQueryGen.cExpParameter(pCampo)))
      If Tipo <> cFormularioEventoCampo.eTipoEventoCampo.Todos Then
         Dim pTip As New _Comunes.cQueryGen.cParam("PTIPO", CInt(Tipo), _Comunes.cQueryGen.eTipoDato.entero)
         Q.Parameters.Add(pTip)
         Q.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpCol("TIPO"), _Comunes.cQueryGen.eTipoCond.Igual, New _Comunes.cQueryGen.cExpParameter(pTip)))
      End If
      Q.DbgTipo = CDebugItem.eTipoCodigo.SELECT_TABLA
      ' DbgInfo is only a trace label. Form and field reach the statement through the parameters
      ' above, not through this text.
      Q.DbgInfo = "Delete_CALCULO: NOMBRE=" & cUtilCadena.SQL(form) & ", CAMPO=" & cUtilCadena.SQL(Campo)
   End Sub
#End Region

    ''' <summary>
    ''' Returns PROPIEDAD, VALOR, SQL and TPSQL for every advanced property stored under one data
    ''' type id. idtype arrives as text and goes through CInt, so "12" becomes 12. A non-numeric
    ''' string throws an InvalidCastException, which reaches the caller because nothing here catches
    ''' it.
    ''' </summary>
    Public Shared Function GetAdvPropsDataType(ByVal cCom As cComunArea, _
                                       ByVal idtype As String) As cSelect_

        Dim Q As cQueryGen = cCom.BaseDatos.NewQueryGenerator
        Q.Table = cCom.DataModel.CATALOGFORMULARIOTIPODATOS_PA


        Dim p As New cQueryGen.cParam("PTIPO", CInt(idtype), _Comunes.cQueryGen.eTipoDato.entero)
        Q.TipoOperacion = cQueryGen.eTipoOperacion.Seleccion
        Q.Parameters.Add(p)
        Q.Columnas.Add(New cQueryGen.cExpCol("PROPIEDAD"))
        Q.Columnas.Add(New cQueryGen.cExpCol("VALOR"))
        Q.Columnas.Add(New cQueryGen.cExpCol("SQL"))
        Q.Columnas.Add(New cQueryGen.cExpCol("TPSQL"))
        Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("TIPOID"), cQueryGen.eTipoCond.Igual, New cQueryGen.cExpParameter(p)))

        Return Q.Build_And_Execute_Select

    End Function

   ''' <summary>
   ''' Lists data types with ID, NOMBRE and TIPOSQL. A tipocontrol of 0 means no filter; any other
   ''' value keeps only the types whose CATALOGTIPOCONTROL equals it.
   ''' </summary>
   Public Shared Function GetDataTypes(ByVal ccom As cComunArea, ByVal tipocontrol As Integer) As cSelect_

      Dim Q As cQueryGen = ccom.BaseDatos.NewQueryGenerator

      Q.Table = ccom.DataModel.CATALOGFORMULARIOTIPODATOS
      Q.TipoOperacion = cQueryGen.eTipoOperacion.Seleccion
      Q.Columnas.Add(New cQueryGen.cExpCol("ID"))
      Q.Columnas.Add(New cQueryGen.cExpCol("NOMBRE"))
      Q.Columnas.Add(New cQueryGen.cExpCol("TIPOSQL"))
      If tipocontrol <> 0 Then
         Dim p As New cQueryGen.cParam("PTIPO", tipocontrol, _Comunes.cQueryGen.eTipoDato.entero)
         Q.Parameters.Add(p)
         Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("CATALOGTIPOCONTROL"), cQueryGen.eTipoCond.Igual, New cQueryGen.cExpParameter(p)))
      End If
      ' The first sort key is ISNULL(TIPOPGS, ' '), which groups types by TIPOPGS and sorts nulls
      ' as if they held a single space. NOMBRE and then ID break ties, so rows with distinct IDs
      ' always come back in the same order.
      Q.OrderBy.Add(New cQueryGen.cExpFuncion("ISNULL", "TIPOPGS", "' '"))
      Q.OrderBy.Add(New cQueryGen.cExpCol("NOMBRE"))
      Q.OrderBy.Add(New cQueryGen.cExpCol("ID"))

      Return Q.Build_And_Execute_Select
   End Function

   ''' <summary>
   ''' Searches the fields of sibling forms. A row must have a form name compared with Tercio
   ''' against nbform's prefix up to its first dot plus ".%", and a field name compared with Tercio
   ''' against "%apattern%". Its form name must also differ from nbform. For nbform "Ventas.Alta"
   ''' and apattern "Cli", the parameters become "ventas.%", "%cli%" and "ventas.alta".
   ''' </summary>
   Public Shared Function GetAllFields(ByVal ccom As cComunArea, ByVal nbform As String, ByVal apattern As String) As cSelect_

      nbform = nbform.ToLower.Trim
      Dim pTxt As String = "%" & apattern.ToLower.Trim & "%"
      ' nbform must contain a dot. Otherwise IndexOf returns -1, and Substring(0, -1) throws an
      ' ArgumentOutOfRangeException that nothing here catches.
      Dim ntable As String = nbform.Substring(0, nbform.IndexOf(".")) & ".%"

      Dim Q As cQueryGen = ccom.BaseDatos.NewQueryGenerator

      Q.Table = ccom.DataModel.CATALOGFORMULARIODESIGNER
      Q.TipoOperacion = cQueryGen.eTipoOperacion.Seleccion
      Q.Columnas.Add(New cQueryGen.cExpCol("CAMPO"))
      Q.Columnas.Add(New cQueryGen.cExpCol("TITULO"))
      Q.Columnas.Add(New cQueryGen.cExpCol("NOMBRE"))

      Q.WhereCondition.Booleancond = cQueryGen.eBooleanCond.OPAnd
      Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("NOMBRE"), cQueryGen.eTipoCond.Tercio, Q.AddParam(New cQueryGen.cParam("PT", ntable, cQueryGen.eTipoDato.texto))))
      Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("CAMPO"), cQueryGen.eTipoCond.Tercio, Q.AddParam(New cQueryGen.cParam("PC", pTxt, cQueryGen.eTipoDato.texto))))
      Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("NOMBRE"), cQueryGen.eTipoCond.Diferente, Q.AddParam(New cQueryGen.cParam("PF", nbform, cQueryGen.eTipoDato.texto))))

      Q.OrderBy.Add(New cQueryGen.cExpCol("CAMPO"))
      Q.OrderBy.Add(New cQueryGen.cExpCol("TITULO"))

      Return Q.Build_And_Execute_Select
   End Function


    ''' <summary>
    ''' This method and the wrappers below pass their arguments unchanged to cbasedatos. Any pattern
    ''' handling happens entirely in those methods.
    ''' </summary>
    Public Shared Function GetTables(ByVal ccom As cComunArea) As cSelect_

        Return ccom.BaseDatos.ObtenerTablas()

    End Function

   Public Shared Function GetViews(ByVal ccom As cComunArea) As cSelect_
      Return ccom.BaseDatos.ObtenerVistas()
   End Function

   Public Shared Function GetTablesAndViews(ByVal ccom As cComunArea) As cSelect_
      Return ccom.BaseDatos.ObtenerTablasYVistas
   End Function

   Public Shared Function GetTablesAndViews(ByVal ccom As cComunArea, ByVal pattern As String) As cSelect_
      Return ccom.BaseDatos.ObtenerTablasYVistasXCadena(pattern)
   End Function


   Public Shared Function GetAllTableColumns(ByVal ccom As cComunArea, ByVal tablename As String) As cSelect_
      Return ccom.BaseDatos.ObtenerColumnasDeTabla(tablename)
   End Function

   Public Shared Function GetAllTableColumns(ByVal ccom As cComunArea, ByVal tablename As String, ByVal pattern As String) As cSelect_
      Return ccom.BaseDatos.ObtenerColumnasDeTablaXCadena(tablename, pattern)
   End Function

   ''' <summary>
   ''' Reads designer rows C whose lowered form name is compared with Tercio against nbtabla plus
   ''' ".%"; "Clientes" gives "clientes.%". A row is kept only when its lowered CAMPO passes the
   ''' NoEn condition against subselect D, which holds the lowered fields of nbform. Rows come back
   ''' sorted by field, one per pair of form and field, so a field on two sibling forms appears
   ''' twice.
   ''' </summary>
   Public Shared Function GetTableFields(ByVal ccom As cComunArea, ByVal nbform As String, ByVal nbtabla As String) As cSelect_


      nbform = nbform.ToLower.Trim

      Dim pTab As New cQueryGen.cParam("PTAB", nbtabla.ToLower.Trim, cQueryGen.eTipoDato.texto)
      Dim pTabLike As New cQueryGen.cParam("PTABLIKE", nbtabla.ToLower.Trim & ".%", cQueryGen.eTipoDato.texto)
      Dim pForm As New cQueryGen.cParam("PFORM", nbform.ToLower.Trim, cQueryGen.eTipoDato.texto)

      Dim Qs As cQueryGen
      Qs = ccom.BaseDatos.NewQueryGenerator
      Qs.Table = ccom.DataModel.CATALOGFORMULARIODESIGNER
      Qs.AliasAs = "C"
      Qs.Parameters.Add(pForm)
      Qs.Parameters.Add(pTab)
      Qs.Parameters.Add(pTabLike)

      'Preparamos qjoin
      Dim QsjxLNK As cQueryGen = ccom.BaseDatos.NewQueryGenerator
      QsjxLNK.Table = ccom.DataModel.CATALOGFORMULARIODESIGNER
      QsjxLNK.AliasAs = "D"
      ' The subselect lowers CAMPO the same way the outer condition does, so names that differ
      ' only in case are compared as equal.
      QsjxLNK.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("NOMBRE", Nothing, "D"), cQueryGen.eTipoCond.Igual, pForm))
      QsjxLNK.Columnas.Add(New cQueryGen.cExpColToLower("CAMPO", Nothing, "D"))
      Dim Exp As New cQueryGen.cExpSubselect(QsjxLNK)


      ' The left join to data types T on T.ID = C.TIPO keeps fields whose TIPO matches no type
      ' row. For those fields, Tipo and Idtipo come back null.
      Dim joinx2 As New cQueryGen.cJoin("T", ccom.DataModel.CATALOGFORMULARIOTIPODATOS, cQueryGen.eTipoJoin.LeftJoin, New cQueryGen.cCond(New cQueryGen.cExpCol("ID", Nothing, "T"), cQueryGen.eTipoCond.Igual, New cQueryGen.cExpCol("TIPO", String.Empty, "C")))
      Qs.TipoOperacion = cQueryGen.eTipoOperacion.Seleccion
      Qs.Columnas.Add(New cQueryGen.cExpCol("NOMBRE", "Formulario", "C"))
      Qs.Columnas.Add(New cQueryGen.cExpCol("CAMPO", Nothing, "C"))
      Qs.Columnas.Add(New cQueryGen.cExpCol("TITULO", Nothing, "C"))
      Qs.Columnas.Add(New cQueryGen.cExpCol("NOMBRE", "Tipo", "T"))
      Qs.Columnas.Add(New cQueryGen.cExpCol("ID", "Idtipo", "T"))
      Qs.Columnas.Add(New cQueryGen.cExpCol("SUBTIPO", Nothing, "C"))
      Qs.Joins.Add(joinx2)
      Qs.WhereCondition.Booleancond = cQueryGen.eBooleanCond.OPAnd
      Qs.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("CAMPO", Nothing, "C"), cQueryGen.eTipoCond.NoEn, Exp))
      Qs.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("NOMBRE", Nothing, "C"), cQueryGen.eTipoCond.Tercio, pTabLike))
      Qs.OrderBy.Add(New cQueryGen.cExpCol("CAMPO", Nothing, "C"))
      Qs.Columnas.Add(New cQueryGen.cExpCol("NOMBRE", Nothing, "C"))

      Return Qs.Build_And_Execute_Select

   End Function


   ''' <summary>
   ''' Lists COLUMN_NAME, DATA_TYPE and CHARACTER_MAXIMUM_LENGTH from ALLCOLUMNS for the table whose
   ''' lowered TABLE_NAME equals nbtabla. A column is kept only when it passes the NoEn condition
   ''' against the lowered CAMPO values of nbform. For example, nbtabla " Clientes" and nbform
   ''' "Clientes.Alta" become "clientes" and "clientes.alta" before the comparison.
   ''' </summary>
   Public Shared Function GetNotExistsColumn(ByVal ccom As cComunArea, ByVal nbform As String, ByVal nbtabla As String) As cSelect_


      nbform = nbform.ToLower.Trim

      Dim pTab As New cQueryGen.cParam("PTAB", nbtabla.ToLower.Trim, cQueryGen.eTipoDato.texto)
      Dim pForm As New cQueryGen.cParam("PFORM", nbform.ToLower.Trim, cQueryGen.eTipoDato.texto)

      Dim Qs As cQueryGen
      Qs = ccom.BaseDatos.NewQueryGenerator
      Qs.Table = ccom.DataModel.ALLCOLUMNS
      Qs.AliasAs = "C"
      Qs.TipoOperacion = cQueryGen.eTipoOperacion.Seleccion
      Qs.Parameters.Add(pTab)
      Qs.Parameters.Add(pForm)

      Dim Qsresul As cQueryGen = ccom.BaseDatos.NewQueryGenerator
      Qsresul.Table = ccom.DataModel.CATALOGFORMULARIODESIGNER
      Qsresul.AliasAs = "D"
      Qsresul.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("NOMBRE", Nothing, "D"), cQueryGen.eTipoCond.Igual, pForm))
      Qsresul.Columnas.Add(New cQueryGen.cExpColToLower("CAMPO", Nothing, "D"))
      Qsresul.Parameters.Add(pForm)
      Dim Exp As New cQueryGen.cExpSubselect(Qsresul)

      Qs.Columnas.Add(New cQueryGen.cExpCol("COLUMN_NAME", Nothing, "C"))
      Qs.Columnas.Add(New cQueryGen.cExpCol("DATA_TYPE", Nothing, "C"))
      Qs.Columnas.Add(New cQueryGen.cExpCol("CHARACTER_MAXIMUM_LENGTH", Nothing, "C"))
      Qs.WhereCondition.Booleancond = cQueryGen.eBooleanCond.OPAnd
      Qs.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("TABLE_NAME", Nothing, "C"), cQueryGen.eTipoCond.Igual, pTab))
      Qs.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("COLUMN_NAME", Nothing, "C"), cQueryGen.eTipoCond.NoEn, Exp))
      Qs.OrderBy.Add(New cQueryGen.cExpCol("COLUMN_NAME", Nothing, "C"))


      Return Qs.Build_And_Execute_Select

   End Function


   ''' <summary>
   ''' Checks whether any annex-table row carries the trimmed, lowered form name, with the row Count
   ''' deciding. Any exception, including one from a Nothing nbform, returns True, so a failed
   ''' lookup reads as the form already existing.
   ''' </summary>
   Public Shared Function ExistsForm(ByVal cCom As cComunArea, ByVal nbform As String) As Boolean
      Dim SRow As cSelect_ = Nothing
      Try
         Dim Q As cQueryGen = cCom.BaseDatos.NewQueryGenerator
         Dim pForm As New cQueryGen.cParam("PFORM", nbform.ToLower.Trim, cQueryGen.eTipoDato.texto)
         Q.Table = cCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA
         Q.Parameters.Add(pForm)
         Q.TipoOperacion = cQueryGen.eTipoOperacion.Seleccion
         Q.Columnas.Add(New cQueryGen.cExpCol("CATALOGFORMULARIODESIGNER"))
         Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower("CATALOGFORMULARIODESIGNER"), cQueryGen.eTipoCond.Igual, pForm))
         SRow = (Q.Build_And_Execute_Select())
         Return SRow.Count <> 0
      Catch ex As Exception
         Return True
      Finally
         ' SRow starts as Nothing, so the Finally block can tell whether the select ran before an
         ' error.
         If SRow IsNot Nothing Then SRow.Close()
      End Try

   End Function

   ''' <summary>
   ''' Acts only on titles that start with INDICADOR_IDIOMA, and only when SYS_CADENA has no row
   ''' whose ID is the full title. The new row stores the full title as ID and the title without its
   ''' first character as TEXTOES. The id argument is never stored; it appears only in the trace
   ''' labels.
   ''' </summary>
   Public Shared Sub InsertSysCadena(ByVal BBDD As _Comunes.cbasedatos, ByVal Titulo As String, ByVal id As String)
      If Titulo.StartsWith(cUtilCaracteresEspeciales.INDICADOR_IDIOMA) Then
         Dim Q As _Comunes.cQueryGen = BBDD.NewQueryGenerator
         Dim pId As New _Comunes.cQueryGen.cParam("pID", Titulo, _Comunes.cQueryGen.eTipoDato.texto)
         Q.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Seleccion
         Q.Table = "SYS_CADENA"
         Q.Columnas.Add(New _Comunes.cQueryGen.cExpCol("ID"))
         Q.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond("ID", cQueryGen.eTipoCond.Igual, Q.AddParam(pId)))
         Q.DbgTipo = CDebugItem.eTipoCodigo.SELECT_TABLA
         Q.DbgInfo = "EXISTS_SYSCADENA - id: " & id & " - Titulo:" & Titulo
         Dim SR As _Comunes.cSelect_ = Q.Build_And_Execute_Select
         ' The EOF result is copied into sinFila so that the reader can be closed before the
         ' insert is built and run.
         Dim sinFila As Boolean = SR.EOF
         SR.Close()

         If sinFila Then
            Dim Q2 As _Comunes.cQueryGen = BBDD.NewQueryGenerator
            Dim pId2 As New _Comunes.cQueryGen.cParam2Insert("pID", Titulo, cQueryGen.eTipoDato.texto, "ID")
            ' Substring(1) removes one leading character. A one-character title gives an empty
            ' TEXTOES, and a Nothing title has already thrown at StartsWith.
            Dim pText As New _Comunes.cQueryGen.cParam2Insert("pTXT", Titulo.Substring(1), cQueryGen.eTipoDato.texto, "TEXTOES")
            Q2.Table = Q.Table
            Q2.TipoOperacion = cQueryGen.eTipoOperacion.Insercion
            Q2.Values.Add(pId2)
            Q2.Values.Add(pText)
            Q2.DbgTipo = CDebugItem.eTipoCodigo.SELECT_TABLA
            Q2.DbgInfo = "INSERT_SYSCADENA - id: " & id & " - Titulo:" & Titulo

            Q2.Build_And_Execute_Insert()
         End If

      End If
   End Sub

   'Borra los bloques de un formulario junto con sus propiedades avanzadas y sus calculos
   Public Shared Sub DeleteBloquesPA(ByVal ccom As cComunArea, ByVal nbform As String)

      ' Removes a form's blocks in three deletes: the blocks' advanced properties, then the
      ' calculations, then the blocks. QSubSel describes the block rows, which are
      ' CATALOGFORMULARIOTAB rows with the form in RFORMULARIO and TIPO "1", the same TIPO that
      ' GetListaCss uses for "BL". It serves twice: as the id subselect for the first delete and
      ' as the final delete itself. Nothing here catches errors, so a failure stops the remaining
      ' steps.
      Dim QSubSel As _Comunes.cQueryGen = ccom.BaseDatos.NewQueryGenerator
      QSubSel = ccom.BaseDatos.NewQueryGenerator


      QSubSel.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Eliminacion
      QSubSel.Table = ccom.DataModel.CATALOGFORMULARIOTAB


      Dim pform As New _Comunes.cQueryGen.cParam("PCFD", nbform.ToLower.Trim, _Comunes.cQueryGen.eTipoDato.texto)

      QSubSel.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Eliminacion
      QSubSel.Parameters.Add(pform)
      'select blq
      QSubSel.Columnas.Add(New _Comunes.cQueryGen.cExpColToLower("ID"))
      QSubSel.WhereCondition.Booleancond = _Comunes.cQueryGen.eBooleanCond.OPAnd
      QSubSel.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpColToLower("RFORMULARIO"), _Comunes.cQueryGen.eTipoCond.Igual, New _Comunes.cQueryGen.cExpParameter(pform)))
      QSubSel.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpColToLower("TIPO"), _Comunes.cQueryGen.eTipoCond.Igual, "1"))
      'delete pa
      Dim qDelete As _Comunes.cQueryGen = ccom.BaseDatos.NewQueryGenerator
      qDelete.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.Eliminacion
      qDelete.Table = ccom.DataModel.CATALOGFORMULARIOTAB_PA
      qDelete.Parameters.Add(pform)
      ' This delete must come first. It finds property rows through the En condition on the block
      ' ids from QSubSel, and that subselect would find nothing once the blocks were gone, leaving
      ' their properties behind.
      qDelete.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpColToLower("TABID"), _Comunes.cQueryGen.eTipoCond.En, New _Comunes.cQueryGen.cExpSubselect(QSubSel)))
      qDelete.DbgTipo = CDebugItem.eTipoCodigo.SELECT_TABLA
      qDelete.DbgInfo = "Delete_BLOQUESPA_PropAb: NOMBRE=" & cUtilCadena.SQL(nbform)
      qDelete.Build_And_Execute_Delete()

      'Borramos los calculos de los bloques que se han eliminado
      Dim qCalculos As _Comunes.cQueryGen = ccom.BaseDatos.NewQueryGenerator

      qCalculos.Table = ccom.DataModel.CATALOGFORMULARIODESIGNERCALCULO
      qCalculos.Parameters.Add(pform)
      qCalculos.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpColToLower("CATALOGFORMULARIODESIGNER"), _Comunes.cQueryGen.eTipoCond.Igual, New _Comunes.cQueryGen.cExpParameter(pform)))
      ' Calculations are matched by the lowered form name and by CAMPO compared with Tercio
      ' against the literal '^%'. Only field names that fit that pattern are removed. This step
      ' does not read the block ids, so its place in the order does not matter.
      qCalculos.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(New _Comunes.cQueryGen.cExpColToLower("CAMPO"), _Comunes.cQueryGen.eTipoCond.Tercio, "'^%'"))
      qCalculos.DbgTipo = CDebugItem.eTipoCodigo.SELECT_TABLA
      qCalculos.DbgInfo = "Delete_BLOQUESCALC_PropAb: NOMBRE=" & cUtilCadena.SQL(nbform)
      qCalculos.Build_And_Execute_Delete()

      'Borramos los bloques
      QSubSel.DbgTipo = CDebugItem.eTipoCodigo.SELECT_TABLA
      QSubSel.DbgInfo = "Delete_BLOQUESPropAb: NOMBRE=" & cUtilCadena.SQL(nbform)
      ' QSubSel now runs on its own as the delete of the block rows, with its RFORMULARIO and TIPO
      ' conditions. It runs last so that the property delete above still found those ids.
      QSubSel.Build_And_Execute_Delete()
   End Sub

   ''' <summary>
   ''' Returns True when no row of Tabla has its lowered Campo column equal to the trimmed, lowered
   ''' valor. Tabla and Campo go into the query as names, so they must be real table and column
   ''' names; only valor is passed as a parameter.
   ''' </summary>
   Public Shared Function NotExistValueAsForeignKey(ByVal ccom As cComunArea, ByVal Tabla As String, ByVal Campo As String, ByVal valor As String) As Boolean
      Dim SRow As cSelect_ = Nothing
      Try
         Dim Q As cQueryGen = ccom.BaseDatos.NewQueryGenerator
         Dim pForm As New cQueryGen.cParam("P", valor.ToLower.Trim, cQueryGen.eTipoDato.texto)
         Q.Table = Tabla
         Q.Parameters.Add(pForm)
         Q.TipoOperacion = cQueryGen.eTipoOperacion.Seleccion
         Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpColToLower(Campo), cQueryGen.eTipoCond.Igual, pForm))
         SRow = (Q.Build_And_Execute_Select())
         Return SRow.Count = 0
      Catch ex As Exception
         ' An error counts as "referenced", so a lookup that could not run never reads as unused.
         Return False
      Finally
         If SRow IsNot Nothing Then SRow.Close()
      End Try

   End Function

End Class
