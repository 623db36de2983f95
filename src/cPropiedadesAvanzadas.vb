' Keeps a case-insensitive set of advanced properties in a Hashtable keyed by lower-cased, trimmed
' name. The set is loaded from the pa nodes of an XML element or from the rows of a cSelect_.
' Typed readers turn a stored value into a string, Boolean or number with a fallback, and
' ValorXClave evaluates a property in a given context. Save walks the live items and the
' separately kept deleted items, calling the overridable Exists, Insert, Update and Delete hooks;
' these return False here, so only subclasses persist anything. The designer-edit methods apply
' one change to the set and then write it out.
Option Strict Off

Imports _Comunes

<Serializable()> Public Class cPropiedadesAvanzadas
    ''' <summary>
    ''' Group captions used to classify properties. GRUPO_CALCULOS matches the group that
    ''' cPropiedad_Calculo.SetXDefecto assigns. Unlike the others, the FEDICION and AGRUPACION
    ''' captions do not start with ¬.
    ''' </summary>
    Public Const GRUPO_PA_NO_SOPORTADA As String = "¬No soportada"
    Public Const GRUPO_DEFINICION As String = "¬Definición"
    Public Const GRUPO_CALCULOS As String = "¬Calculos"
    Public Const GRUPO_GENERAL As String = "¬General"
    Public Const GRUPO_PROPIEDADES_FC As String = "¬Propiedades para formulario de columnas"
    Public Const GRUPO_CAMPOS_DE_TEXTO As String = "¬Campos de texto"
    Public Const GRUPO_CAMPOS_NUMERICOS As String = "¬Campos numéricos"
    Public Const GRUPO_CAMPOS_FECHA As String = "¬Campos fecha"
    Public Const GRUPO_CAMPOS_FORMULARIO As String = "¬Campos formulario"
    Public Const GRUPO_CAMPOS_FORMULARIO_TABLA As String = "¬Campos Formulario: Tabla"
    Public Const GRUPO_CAMPOS_FORMULARIO_AGENDA As String = "¬Campos Formulario: Agenda"
    Public Const GRUPO_CAMPOS_FORMULARIO_KANBAN As String = "¬Campos Formulario: Kanban"
    Public Const GRUPO_CAMPOS_FORMULARIO_CUSTOMTEXT As String = "¬Campos Formulario: Personalización textos y tooltip"
    Public Const GRUPO_CAMPOS_FORMULARIO_FEDICION As String = "Campos Formulario: Visualización F.Edición"
    Public Const GRUPO_CAMPOS_FORMULARIO_AGRUPACION As String = "Campos Formulario: Agrupaciones"
    Public Const GRUPO_CAMPOS_ARCHIVO As String = "¬Selector de Archivos-Imágnes"
    Public Const GRUPO_CAMPOS_USUARIO As String = "¬Selector de usuarios"
    Public Const GRUPO_SELECTOR As String = "¬Selectores"
    Public Const GRUPO_AUTOCOMPLETE As String = "¬Campos autocomplete"

    Public Const GRUPO_EDITOR_HTML As String = "¬Editor de HTML"
    Public Const GRUPO_IMAGEN As String = "¬Imagen"
    Public Const GRUPO_DIAGRAMA As String = "¬Diagrama"
    Public Const GRUPO_DIAGRAMAWF As String = "¬Diagrama del proceso"
    Public Const GRUPO_P2P As String = "¬Plan2Plan"

    ''' <summary>
    ''' Live properties keyed by lower-cased, trimmed name. Every accessor normalises the key the
    ''' same way, except DeleteItem.
    ''' </summary>
    Protected Items As New Hashtable
    ''' <summary>
    ''' Properties removed by DeleteItem, keyed by their Nombre, kept until Save manages to delete
    ''' them from storage.
    ''' </summary>
    Protected ItemsBorrados As New Hashtable

    ''' <summary>
    ''' Fills the set from the pa children of the given node.
    ''' </summary>
    Public Sub New(ByRef aXMLItemnode As System.Xml.XmlNode)
        LoadXXML(aXMLItemnode)
    End Sub

    Public Sub New()

    End Sub

    Public Overridable ReadOnly Property Keys() As System.Collections.ICollection
        Get
            Return Items.Keys
        End Get
    End Property

    ''' <summary>
    ''' Returns the internal Hashtable itself, not a copy, so changes made through it skip key
    ''' normalisation and affect this set.
    ''' </summary>
    Public ReadOnly Property All_Items() As Hashtable
        Get
            Return Items
        End Get
    End Property

    ''' <summary>
    ''' Both lookup and store normalise the key, so ' MiProp ' and miprop reach the same entry. A
    ''' Nothing key reads as Nothing and a store with it is ignored; a missing key also reads as
    ''' Nothing.
    ''' </summary>
    Default Public Overridable Property Item(ByVal index As String) As cPropiedad
        Get
            If index Is Nothing Then Return Nothing

            index = index.ToLower.Trim

            If Items.Contains(index) Then
                Item = CType(Items.Item(index), cPropiedad)
            Else
                Item = Nothing
            End If

        End Get
        Set(ByVal value As cPropiedad)

            If index Is Nothing Then
                Exit Property
            End If

            index = index.ToLower.Trim
            Items.Item(index) = value

        End Set
    End Property

    ''' <summary>
    ''' Returns the stored value trimmed. AltValue is returned when the key is Nothing or absent, or
    ''' when the stored value is Nothing. A whitespace-only value comes back trimmed, not as
    ''' AltValue.
    ''' </summary>
    Public Overridable ReadOnly Property ItemValueSTR(ByVal index As String, ByVal AltValue As String) As String
        Get

            If index Is Nothing Then Return AltValue

            index = index.ToLower.Trim

            If Items.Contains(index) Then
                ItemValueSTR = CType(Items.Item(index), cPropiedad).Valor
                If ItemValueSTR Is Nothing Then
                    ItemValueSTR = AltValue
                Else
                    ItemValueSTR = ItemValueSTR.ToString.Trim
                End If
            Else
                ItemValueSTR = AltValue
            End If

        End Get
    End Property

    ''' <summary>
    ''' Falls back to AltValue when the value is missing or cUtilCadena.IsNull rejects it. Otherwise
    ''' only 0 and false, in any case, mean False; any other text, such as no or 2, reads as True.
    ''' </summary>
    Public Overridable ReadOnly Property ItemValueBool(ByVal index As String, ByVal AltValue As Boolean) As Boolean
        Get

            Dim AuxValue As String = Me.ItemValueSTR(index, CStr(Nothing))

            If AuxValue Is Nothing Then
                Return AltValue
            End If

            If cUtilCadena.IsNull(AuxValue) Then
                Return AltValue
            End If

            AuxValue = AuxValue.ToLower
            If AuxValue = "0" Or AuxValue = "false" Then
                Return False
            Else
                Return True
            End If

        End Get
    End Property

    ''' <summary>
    ''' Returns a Long even though the fallback is an Integer. Non-numeric text such as abc gives
    ''' AltValue, and numeric text goes through CLng, so 2.6 becomes 3.
    ''' </summary>
    Public Overridable ReadOnly Property ItemValueInt(ByVal index As String, ByVal AltValue As Integer) As Long
        Get

            Dim AuxValue As String = Me.ItemValueSTR(index, CStr(Nothing))

            If AuxValue Is Nothing Then
                Return AltValue
            End If

            If cUtilCadena.IsNull(AuxValue) Then
                Return AltValue
            End If

            If IsNumeric(AuxValue) Then
                Return CLng(AuxValue)
            Else
                Return AltValue
            End If

        End Get
    End Property

    ''' <summary>
    ''' IsNumeric and Double.TryParse must both accept the text; if either refuses it, AltValue is
    ''' returned.
    ''' </summary>
    Public Overridable ReadOnly Property ItemValueDbl(ByVal index As String, ByVal AltValue As Double) As Double
        Get

            Dim AuxValue As String = Me.ItemValueSTR(index, CStr(Nothing))

            If AuxValue Is Nothing Then
                Return AltValue
            End If

            If cUtilCadena.IsNull(AuxValue) Then
                Return AltValue
            End If

            If IsNumeric(AuxValue) Then
                Dim Valor As Double = 0
                If Double.TryParse(AuxValue, Valor) Then
                    Return Valor
                End If
            End If

            Return AltValue

        End Get
    End Property

    ''' <summary>
    ''' Uses the same checks as ItemValueDbl but parses as Decimal, which keeps the exact decimal
    ''' digits.
    ''' </summary>
    Public Overridable ReadOnly Property ItemValueDec(ByVal index As String, ByVal AltValue As Decimal) As Decimal
        Get

            Dim AuxValue As String = Me.ItemValueSTR(index, CStr(Nothing))

            If AuxValue Is Nothing Then
                Return AltValue
            End If

            If cUtilCadena.IsNull(AuxValue) Then
                Return AltValue
            End If

            If IsNumeric(AuxValue) Then
                Dim Valor As Decimal = 0
                If Decimal.TryParse(AuxValue, Valor) Then
                    Return Valor
                End If
            End If

            Return AltValue

        End Get
    End Property

    Public Overridable ReadOnly Property Contains(ByVal index As String) As Boolean
        Get
            If index Is Nothing Then
                Return False
            Else
                Return Items.Contains(index.ToLower.Trim)
            End If

        End Get
    End Property

    ''' <summary>
    ''' Inserts or replaces under the normalised key. Unlike the Item setter, a Nothing index is not
    ''' guarded and fails on ToLower.
    ''' </summary>
    Public WriteOnly Property Add(ByVal index As String) As cPropiedad
        Set(ByVal value As cPropiedad)

            If Items.Contains(index.ToLower.Trim) Then
                Items.Item(index.ToLower.Trim) = value
            Else
                Items.Add(index.ToLower.Trim, value)
            End If

        End Set
    End Property

    ''' <summary>
    ''' Only children named pa, in any case, are read, and a later node with the same name replaces
    ''' an earlier one. Writing Items directly stays consistent with Item because
    ''' XMLNode2PropiedadAvanzada already lower-cases and trims the name.
    ''' </summary>
    Public Overridable Overloads Sub LoadXXML(ByRef aXMLItemnode As System.Xml.XmlNode)
        Dim aXMLAuxNode As System.Xml.XmlNode
        Dim aPropiedadAvanzada As cPropiedadAvanzada

        For Each aXMLAuxNode In aXMLItemnode.ChildNodes
            If aXMLAuxNode.Name.ToLower.Trim = "pa" Then
                aPropiedadAvanzada = XMLNode2PropiedadAvanzada(aXMLAuxNode)
                If aPropiedadAvanzada IsNot Nothing Then
                    Items(aPropiedadAvanzada.Nombre) = aPropiedadAvanzada
                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Missing nombre, valor and sql attributes become empty text, and the tpsql integer is cast to
    ''' cPropiedad.eTipoEjecucionPropiedad.
    ''' </summary>
    Public Overridable Function XMLNode2PropiedadAvanzada(ByRef aXmlTipoD As System.Xml.XmlNode) As cPropiedadAvanzada

        Dim aNombre As String = cUtilXML.strAttribute(aXmlTipoD, "nombre", "")
        aNombre = aNombre.ToLower.Trim
        Dim aValor As String = cUtilXML.strAttribute(aXmlTipoD, "valor", "")
        Dim aSQL As String = cUtilXML.strAttribute(aXmlTipoD, "sql", "")
        Dim aTpSQL As Integer = cUtilXML.IntAttribute(aXmlTipoD, "tpsql", 0)
        ' A tpsql outside the enum (0 or 1) is reset to 0.
        If aTpSQL > 1 Or aTpSQL < 0 Then aTpSQL = 0

        Return New cPropiedadAvanzada(aNombre, aValor, aSQL, CType(aTpSQL, cPropiedad.eTipoEjecucionPropiedad))
    End Function

    ''' <summary>
    ''' Rewinds the cursor first, so rows already passed before the call are loaded too. A row with
    ''' the same PROPIEDAD overwrites an earlier one. The method always returns True.
    ''' </summary>
    Public Overridable Function LoadXRow(ByVal Sel As _Comunes.cSelect_) As Boolean
        Dim aPropiedad As cPropiedadAvanzada
        Sel.MoveFirst()

        Do While Not Sel.EOF
            aPropiedad = cPropiedadesAvanzadas.SelRow2PropiedadAvanzada(Sel)
            If aPropiedad IsNot Nothing Then
                Items(aPropiedad.Nombre) = aPropiedad
            End If
            Sel.MoveNext()
        Loop

        Return True

    End Function

    ''' <summary>
    ''' Reads the current row without moving the cursor and returns Nothing at EOF. PROPIEDAD and
    ''' VALOR are read directly, while SQL and TPSQL default to empty and 0 when those columns are
    ''' absent.
    ''' </summary>
    Public Shared Function SelRow2PropiedadAvanzada(ByVal Sel As _Comunes.cSelect_) As cPropiedadAvanzada
        If Sel.EOF Then Return Nothing

        Dim aNombre As String = Sel.Campo("PROPIEDAD").ToString.ToLower.Trim

        aNombre = aNombre.ToLower.Trim
        Dim aValor As String = Sel.Campo("VALOR").ToString
        Dim aSQL As String = Sel.CampoSiExiste("SQL", String.Empty).ToString
        Dim aTpSQL As Integer = CInt(Sel.CampoNumSiExiste("TPSQL", 0))
        ' Same rule as the XML load: a TPSQL outside the enum becomes 0.
        If aTpSQL > 1 Or aTpSQL < 0 Then aTpSQL = 0

        Return New cPropiedadAvanzada(aNombre, aValor, aSQL, CType(aTpSQL, cPropiedad.eTipoEjecucionPropiedad))
    End Function

    ''' <summary>
    ''' Evaluates the property through Calcular_Value_ with the given context objects; an unknown
    ''' key gives an empty string. The stored item is cast to cPropiedadAvanzada, so any other
    ''' cPropiedad stored under the key raises an invalid cast.
    ''' </summary>
    Public Overridable Function ValorXClave(ByVal Clave As String, ByVal aCom As cComunArea, Optional ByRef aAgenda As cAgenda = Nothing, Optional ByRef aCatProceso As cCatalogProceso = Nothing, Optional ByRef aFormulario As cCatalogFormulario = Nothing) As String

        Dim aPropiedad As cPropiedadAvanzada

        If Items.Contains(Clave.ToLower.Trim) Then
            aPropiedad = CType(Items.Item(Clave.ToLower.Trim), cPropiedadAvanzada)
            Return aPropiedad.Calcular_Value_(aCom, aAgenda, aCatProceso, aFormulario)
        Else
            Return String.Empty
        End If

    End Function

    ''' <summary>
    ''' The typed variants convert the result of ValorXClave with cUtilCadena, which receives
    ''' AltValue as the fallback.
    ''' </summary>
    Public Overridable Function ValorBoolXClave(ByVal Clave As String, ByVal aCom As cComunArea, ByVal AltValue As Boolean, Optional ByRef aAgenda As cAgenda = Nothing, Optional ByRef aCatProceso As cCatalogProceso = Nothing, Optional ByRef aFormulario As cCatalogFormulario = Nothing) As Boolean
        Return cUtilCadena.Str2Bool(Me.ValorXClave(Clave, aCom, aAgenda, aCatProceso, aFormulario), AltValue)
    End Function

    Public Overridable Function ValorIntXClave(ByVal Clave As String, ByVal aCom As cComunArea, ByVal AltValue As Integer, Optional ByRef aAgenda As cAgenda = Nothing, Optional ByRef aCatProceso As cCatalogProceso = Nothing, Optional ByRef aFormulario As cCatalogFormulario = Nothing) As Integer
        Return cUtilCadena.Str2Int(Me.ValorXClave(Clave, aCom, aAgenda, aCatProceso, aFormulario), AltValue)
    End Function

    Public Overridable Function ValorNumXClave(ByVal Clave As String, ByVal aCom As cComunArea, ByVal AltValue As Double, Optional ByRef aAgenda As cAgenda = Nothing, Optional ByRef aCatProceso As cCatalogProceso = Nothing, Optional ByRef aFormulario As cCatalogFormulario = Nothing) As Double
        Return cUtilCadena.Str2Num(Me.ValorXClave(Clave, aCom, aAgenda, aCatProceso, aFormulario), AltValue)
    End Function

    Public Overridable Function ValorStrXClave(ByVal Clave As String, ByVal aCom As cComunArea, ByVal AltValue As String, Optional ByRef aAgenda As cAgenda = Nothing, Optional ByRef aCatProceso As cCatalogProceso = Nothing, Optional ByRef aFormulario As cCatalogFormulario = Nothing) As String
        Dim Res As String = Me.ValorXClave(Clave, aCom, aAgenda, aCatProceso, aFormulario)

        ' IIf evaluates both branches before choosing. AltValue is returned when
        ' cUtilCadena.IsNull rejects the computed text.
        Res = CStr(IIf(cUtilCadena.IsNull(Res), AltValue, Res))

        Return Res
    End Function

    ''' <summary>
    ''' AKey is matched as given, without lower-casing or trimming. The property is marked
    ''' Eliminado, leaves Items and goes into ItemsBorrados under its Nombre, to be deleted by the
    ''' next Save. An absent key still returns True.
    ''' </summary>
    Public Overridable Function DeleteItem(ByVal AKey As String) As Boolean
        Dim aAuditorPrecondicionScriptBD As cPropiedad

        If Not Items.Contains(AKey) Then
            Return True
        End If

        aAuditorPrecondicionScriptBD = CType(Items(AKey), cPropiedad)
        aAuditorPrecondicionScriptBD.Estado = eEstadoModificacion.Eliminado
        Items.Remove(AKey)

        If Not ItemsBorrados.Contains(AKey) Then
            ItemsBorrados.Add(aAuditorPrecondicionScriptBD.Nombre, aAuditorPrecondicionScriptBD)
        End If

        Return True

    End Function

    ''' <summary>
    ''' For each live item that already exists in storage, an empty value deletes it and any other
    ''' value updates it. For one that does not exist, a non-empty value is inserted for PA storage
    ''' or written with Update for the Columna and Subtipo kinds; other kinds are skipped. Estado
    ''' returns to SinCambios only when the hook reports success, except in the Columna/Subtipo
    ''' branch, whose result is not checked.
    ''' </summary>
    Public Overridable Function Save(ByVal ObjetoCalificado As cClaseBaseConBd) As Boolean
        Dim aAuditorPrecondicionScriptBD As cPropiedad
        Dim aClave As String

        For Each aClave In Items.Keys
            aAuditorPrecondicionScriptBD = Me.Item(aClave)

            If Exists(aAuditorPrecondicionScriptBD, ObjetoCalificado) Then
                If cUtilCadena.IsNull(aAuditorPrecondicionScriptBD.Valor) Then
                    If Delete(aAuditorPrecondicionScriptBD, ObjetoCalificado) Then
                        aAuditorPrecondicionScriptBD.Estado = eEstadoModificacion.SinCambios
                    End If
                ElseIf Update(aAuditorPrecondicionScriptBD, ObjetoCalificado) Then
                    aAuditorPrecondicionScriptBD.Estado = eEstadoModificacion.SinCambios
                End If
            ElseIf Not cUtilCadena.IsNull(aAuditorPrecondicionScriptBD.Valor) Then

                Select Case aAuditorPrecondicionScriptBD.TipoGuardado
                    Case cPropiedad.eTipoGuardado.PA
                        If Insert(aAuditorPrecondicionScriptBD, ObjetoCalificado) Then
                            aAuditorPrecondicionScriptBD.Estado = eEstadoModificacion.SinCambios
                        End If

                    Case cPropiedad.eTipoGuardado.Columna, cPropiedad.eTipoGuardado.Subtipo, cPropiedad.eTipoGuardado.Subtipo1
                        Call Update(aAuditorPrecondicionScriptBD, ObjetoCalificado)

                End Select

            End If
        Next

        Dim aEntryPropiedadesABorrar As System.Collections.IDictionaryEnumerator
        Dim aClavePropiedadABorrar As String

        ' Enumerates a copy of ItemsBorrados, because removing entries from a Hashtable while
        ' enumerating it would throw. Only entries that are deleted successfully are removed;
        ' failed ones stay for the next Save.
        aEntryPropiedadesABorrar = New Hashtable(ItemsBorrados).GetEnumerator
        Do While aEntryPropiedadesABorrar.MoveNext
            aClavePropiedadABorrar = CStr(aEntryPropiedadesABorrar.Key)
            aAuditorPrecondicionScriptBD = CType(aEntryPropiedadesABorrar.Value, cPropiedad)
            If Delete(aAuditorPrecondicionScriptBD, ObjetoCalificado) Then
                aAuditorPrecondicionScriptBD.Estado = eEstadoModificacion.SinCambios
                ItemsBorrados.Remove(aClavePropiedadABorrar)
            End If
        Loop

        ' The result is True whatever the hooks returned.
        Return True

    End Function

    ''' <summary>
    ''' Storage hooks for subclasses. Here they all return False, so Save writes nothing and marks
    ''' nothing as unchanged.
    ''' </summary>
    Public Overridable Function Insert(ByVal P As cPropiedad, ByVal ObjetoCalificado As cClaseBaseConBd) As Boolean
        Return False
    End Function

    Public Overridable Function Update(ByVal P As cPropiedad, ByVal ObjetoCalificado As cClaseBaseConBd) As Boolean
        Return False
    End Function

    Public Overridable Function Delete(ByVal P As cPropiedad, ByVal ObjetoCalificado As cClaseBaseConBd) As Boolean
        Return False
    End Function

    Public Overridable Function Exists(ByVal P As cPropiedad, ByVal ObjetoCalificado As cClaseBaseConBd) As Boolean
        Return False
    End Function

    Public Overridable Function ExistsCalculo(ByVal P As cPropiedad_Calculo, ByVal ObjetoCalificado As cClaseBaseConBd) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Returns the property's Valor, not its SQL text; a missing key yields an empty string.
    ''' </summary>
    Public Overridable Function SQLxClave(ByVal Clave As String) As String

        If Items.Contains(Clave.ToLower.Trim) Then
            Return CType(Items.Item(Clave.ToLower.Trim), cPropiedadAvanzada).Valor
        Else
            Return String.Empty
        End If

    End Function

    Public Overridable Function Todas_Las_Propiedades_Posibles_XDefecto(ByVal aCom As cComunArea) As cListaDePropiedades
        Return New cListaDePropiedades
    End Function


    ''' <summary>
    ''' Applies a designer edit. An existing property takes the new raw value and is marked
    ''' Eliminado when empty, or Modificado otherwise; an unknown one is added as a clone marked
    ''' Nuevo. The whole set is then saved, and any exception, including a failed cast of O, becomes
    ''' False.
    ''' </summary>
    Public Overridable Function Modifica_PropiedadAvanzada_Desde_Disenio(ByVal P As cPropiedad, ByVal O As Object) As Boolean
        Try
            Dim Prop As cPropiedad = Nothing

            If Me.Contains(P.Nombre) Then
                Prop = CType(Items(P.Nombre), cPropiedad)
                Prop.ValorReal = P.Valor
                If cUtilCadena.IsNull(P.Valor) Then
                    Prop.Estado = eEstadoModificacion.Eliminado
                Else
                    Prop.Estado = eEstadoModificacion.Modificado
                End If

            Else
                Prop = P.Clonar
                Me.Add(P.Nombre) = Prop
                Prop.Estado = eEstadoModificacion.Nuevo
            End If

            Return Me.Save(CType(O, cClaseBaseConBd))

        Catch ex As Exception
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Empty body, so it returns the default False.
    ''' </summary>
    Public Overridable Function Modifica_Propiedad_CFD_Desde_Disenio(ByVal P As cPropiedad_CFD_TABLA, ByVal ObjetoCalificado As cClaseBaseConBd) As Boolean

    End Function


    ''' <summary>
    ''' Calculations do not go through Save: after updating the set, ExistsCalculo picks Delete,
    ''' Update or Insert for just this property, and that result is returned. An existing
    ''' calculation cleared to empty is also moved to ItemsBorrados by DeleteItem, so a later Save
    ''' calls Delete for it as well.
    ''' </summary>
    Public Overridable Function Modifica_Calculo_Desde_Disenio(ByVal P As cPropiedad_Calculo, ByVal ObjetoCalificado As Object) As Boolean
        Try
            Dim Prop As cPropiedad_Calculo = Nothing

            If Me.Contains(P.Nombre) Then
                Prop = CType(Items(P.Nombre), cPropiedad_Calculo)
                Prop.ValorReal = P.Valor
                If cUtilCadena.IsNull(Prop.Valor) Then
                    Prop.Estado = eEstadoModificacion.Eliminado
                    Me.DeleteItem(P.Nombre)
                Else
                    Prop.Estado = eEstadoModificacion.Modificado
                End If
            Else
                ' DirectCast needs Clonar to return a calculation; each Clonar in the calculation
                ' types creates an instance of its own class.
                Prop = DirectCast(P.Clonar(), cPropiedad_Calculo)
                Prop.CatalogFormularioDesigner = P.CatalogFormularioDesigner
                Me.Add(P.Nombre) = Prop
                Prop.Estado = eEstadoModificacion.Nuevo
            End If

            Dim blnRes As Boolean = False
            If Me.ExistsCalculo(Prop, ObjetoCalificado) Then
                If cUtilCadena.IsNull(P.Valor) Then
                    blnRes = Me.Delete(Prop, ObjetoCalificado)
                Else
                    blnRes = Me.Update(Prop, ObjetoCalificado)
                End If
            Else
                ' A new, empty calculation writes nothing, and the method returns False.
                If Not cUtilCadena.IsNull(P.Valor) Then blnRes = Me.Insert(Prop, ObjetoCalificado)

            End If

            Return blnRes

        Catch ex As Exception
            Return False
        End Try

    End Function

End Class
