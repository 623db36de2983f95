' Converts form designs stored in the designer catalog tables into an XML schema whose layout uses
' column counts instead of absolute positions. The shared GenerarEsquemaXML_ConvertirAResponsive
' builds one generator per form, then reads each related table in turn (conditions, validators,
' form PAs, data types, tabs, fields, design elements, calculations) and sends every row to the
' owning generator through keyed Collections. Each generator appends nodes under its
' pNodoFormulario in the inherited pDoc and keeps cCampoInfo, cEDInfo and cBloqueInfo records that
' hold absolute coordinates. After all loads, elements are placed into nested blocks by rectangle
' containment, sorted into rows, and given a column count out of MaxNCol relative to a full width
' (CienXCien). The load order matters: tabs must exist before fields are linked to them, fields
' before their PAs and calculations, and block assignment runs only after everything is loaded.
Imports _UtilCr
Imports _Comunes
Imports _Apunte.cEsquemaXMLGenerador.eTipoElemento
Imports System.Xml
Imports System.IO.Compression


''' <summary>
''' Generator for one form; it also holds the nested element and block classes that share its
''' configuration through their pGDoc reference.
''' </summary>
Public Class cEsquemaXMLGenerador_Formulario_XML3
    Inherits cEsquemaXMLGenerador_Formulario
    ''' <summary>
    ''' Calculation types written to the schema: field calculations are merged into one numeric
    ''' calculation; the form validator runs as a Validate event.
    ''' </summary>
    Protected Enum eTipoCalculo
        ''' <summary>
        ''' Field calculations of types 0 to 3 are rewritten to this value in
        ''' LoadCampos_calculosXRow, keeping the original type in a separate bdtipo attribute.
        ''' </summary>
        CalculoNumerico = cFormularioEventoCampo.eTipoEventoCampo.Calculo
        ''' <summary>
        ''' Used by pLoadValidadorDelFormularioXRow both as the calculo tipo attribute and as the
        ''' last segment of the calculation id.
        ''' </summary>
        ValidadorDeFomulario = cFormularioEventoCampo.eTipoEventoCampo.Validate
    End Enum
    ''' <summary>
    ''' Design units per layout unit; coordinates from the catalog are divided by this to get the
    ''' "ancho" and "alto" attributes.
    ''' </summary>
    Public Const DEFAULT_UDsPlan2Pixels As Integer = 15
    ''' <summary>
    ''' Unscaled full width (1200); it is multiplied by UDsPlan2Pixels before use, e.g. 1200 * 15 =
    ''' 18000 design units.
    ''' </summary>
    Public Const DEFAULT_CienXCien As Integer = 20 * 60 ' 20 caracteres por linea a trazo 60
    ''' <summary>
    ''' Number of grid columns that a full-width row is split into.
    ''' </summary>
    Public Const DEFAULT_MaxNCol As Integer = 12
    ''' <summary>
    ''' Unscaled margin; scaled by UDsPlan2Pixels it pads widths and sets the tolerance for "first
    ''' in line".
    ''' </summary>
    Public Const DEFAULT_Umbral As Integer = 10
    ''' <summary>
    ''' Unscaled vertical tolerance within which two elements count as the same row.
    ''' </summary>
    Public Const DEFAULT_Umbral_MismaFila As Integer = 5
    ''' <summary>
    ''' Unscaled width of one title character, used to estimate label widths.
    ''' </summary>
    Public Const DEFAULT_Char2Pixels As Integer = 5


    ''' <summary>
    ''' Instance copies of the layout parameters; the nested info classes read them through pGDoc,
    ''' so one form's values apply to all its elements.
    ''' </summary>
    Public UDsPlan2Pixels As Integer = DEFAULT_UDsPlan2Pixels
    ''' <summary>
    ''' Full width in design units (18000 with the defaults); CalcularCienXCien may widen it per
    ''' form before CalcularNColElementos uses it.
    ''' </summary>
    Public CienXCien As Integer = DEFAULT_CienXCien * DEFAULT_UDsPlan2Pixels
    ''' <summary>
    ''' Only assigned by LoadPAXRow when the form has a numeric "width" PA.
    ''' </summary>
    Public PAAncho As Integer = 0
    Public MaxNCol As Integer = DEFAULT_MaxNCol

    ''' <summary>
    ''' Scaled margin: 10 * 15 = 150 design units with the defaults.
    ''' </summary>
    Public Umbral As Integer = 10 * DEFAULT_UDsPlan2Pixels
    ''' <summary>
    ''' Scaled same-row tolerance: 5 * 15 = 75 design units with the defaults.
    ''' </summary>
    Public Umbral_MismaFila As Integer = 5 * DEFAULT_UDsPlan2Pixels
    ''' <summary>
    ''' Scaled width per title character: 5 * 15 = 75 design units with the defaults.
    ''' </summary>
    Public Char2VBUnits As Integer = 5 * DEFAULT_UDsPlan2Pixels

    ''' <summary>
    ''' Lower-cased names of forms that this form embeds as edit subforms; filled by
    ''' TratamientoDeSubtipos and read by other forms' CalcularCienXCien to detect that they are
    ''' used as subforms.
    ''' </summary>
    Public FormulariosDeEdicionUtilizados As New Collection

    ''' <summary>
    ''' cCampoInfo per field keyed by "form|field"; filled by LoadCampoXRow and walked in
    ''' AsignarElementosABloques2.
    ''' </summary>
    Protected pCamposInfo As New Collection
    ''' <summary>
    ''' Rebuilt by AsignarElementosABloques2 with fields that have no tab;
    ''' TratamientoDeCamposOcultos then hangs them directly under the form node.
    ''' </summary>
    Protected pCamposSinTabAsignado As New Collection

    ''' <summary>
    ''' Set to False by LoadPAFormXRow when the form carries an "update_date" PA.
    ''' </summary>
    Protected ConvertirAResponsive As Boolean = True

    ''' <summary>
    ''' cEDInfo per ordinary design element keyed by its id; design elements that become container
    ''' blocks are not stored here.
    ''' </summary>
    Protected pEDInfo As New Collection
    ''' <summary>
    ''' Root cBloqueInfo per tab id, created in LoadTabXRow with no rectangle, so it accepts any
    ''' field or element given to it.
    ''' </summary>
    Protected pEstructuraBloqueInfoXTab As New Collection
    ''' <summary>
    ''' Root "bloque" XmlElement per tab id; RelaccionarCampoYTab uses it to check that a tab
    ''' belongs to this form.
    ''' </summary>
    Protected pBloquesXTab As New Collection

    ''' <summary>
    ''' Set by CreateGenericTab for forms without tabs; once pBloqueInfoAutoGeneradoParaElFormulario
    ''' is set, layout uses that single block and ignores the per-tab blocks.
    ''' </summary>
    Private pSolapaAutoGeneradaParaElFormulario As XmlElement = Nothing
    Private pBloqueAutoGeneradoParaElFormulario As XmlElement = Nothing
    Private pBloqueInfoAutoGeneradoParaElFormulario As cBloqueInfo = Nothing
    Private pBloquesXLogo As New Collection

    'Control de Id's generados
    Protected GenradorDEIds As Integer = 0
    ''' <summary>
    ''' Largest bottom and right edge seen among fields and design elements, in design units; grown
    ''' during loading and read by CalcularCienXCien.
    ''' </summary>
    Protected AltoEnPosicionesAbsolutas As Integer = 0
    Protected AnchoEnPosicionesAbsolutas As Integer = 0
    ''' <summary>
    ''' Passed to cCatalogFormularioElementoDiseno.LoadXRow as its responsive flag.
    ''' </summary>
    Protected pResponsive As Boolean = False

    ''' <summary>
    ''' Reads the layout parameters from configuration for a standalone generator.
    ''' </summary>
    Sub New(ByVal aCom As cComunArea)
        MyBase.New(aCom)
        pCargarConfiguracion()
    End Sub
    ''' <summary>
    ''' Takes already scaled parameters, so the shared generator can read configuration once and
    ''' reuse the values for every form.
    ''' </summary>
    Sub New(ByVal aCom As cComunArea, aUDsPlan2Pixels As Integer, aCienXCien As Integer, aMaxNCol As Integer, aUmbral As Integer, aUmbral_MismaFila As Integer, aChar2VBUnits As Integer)
        MyBase.New(aCom)
        UDsPlan2Pixels = aUDsPlan2Pixels
        CienXCien = aCienXCien
        MaxNCol = aMaxNCol
        Umbral = aUmbral
        Umbral_MismaFila = aUmbral_MismaFila
        Char2VBUnits = aChar2VBUnits
    End Sub
    ''' <summary>
    ''' Per-instance counter; the "BA" and "BR" block ids built from it are unique within one form
    ''' only.
    ''' </summary>
    Protected Function pNewId() As Integer
        GenradorDEIds += 1
        Return GenradorDEIds
    End Function
    ''' <summary>
    ''' Overridable hook so a subclass can take its parameters from elsewhere; the base reads the
    ''' shared configuration key.
    ''' </summary>
    Protected Overridable Sub pCargarConfiguracion()
        CargarConfiguracion(MiCom, UDsPlan2Pixels, CienXCien, MaxNCol, Umbral, Umbral_MismaFila, Char2VBUnits)
    End Sub
    ''' <summary>
    ''' Parses a pipe-separated list in the order UDsPlan2Pixels, CienXCien, MaxNCol, Umbral,
    ''' Umbral_MismaFila, Char2VBUnits; e.g. "15|1200|12|10|5|5" yields 15, 18000, 12, 150, 75, 75.
    ''' Parts that are missing leave the ByRef value as the caller set it, and each part uses its
    ''' own default as the Str2Int fallback.
    ''' </summary>
    Shared Sub CargarConfiguracion(aCom As cComunArea, ByRef aUDsPlan2Pixels As Integer, ByRef aCienXCien As Integer, ByRef aMaxNCol As Integer, ByRef aUmbral As Integer, ByRef aUmbral_MismaFila As Integer, ByRef aChar2VBUnits As Integer)
        Dim AuxVal As String = aCom.Get_ConfigValue2("CONFIG_PARAMETROS_CONVERSION_BLOQUES")
        Dim AuxValParts() As String = AuxVal.Split(CChar("|"))
        If AuxValParts.Length > 0 Then
            aUDsPlan2Pixels = cUtilCadena.Str2Int(AuxValParts(0), DEFAULT_UDsPlan2Pixels)
            ' UDsPlan2Pixels must be parsed first and kept positive, because every later part is
            ' multiplied by it and it is later used as a divisor.
            If aUDsPlan2Pixels <= 0 Then aUDsPlan2Pixels = DEFAULT_UDsPlan2Pixels ' Por seguridad
        End If
        If AuxValParts.Length > 1 Then aCienXCien = cUtilCadena.Str2Int(AuxValParts(1), DEFAULT_CienXCien) * aUDsPlan2Pixels
        If AuxValParts.Length > 2 Then aMaxNCol = cUtilCadena.Str2Int(AuxValParts(2), DEFAULT_MaxNCol)
        If AuxValParts.Length > 3 Then aUmbral = cUtilCadena.Str2Int(AuxValParts(3), DEFAULT_Umbral) * aUDsPlan2Pixels
        If AuxValParts.Length > 4 Then aUmbral_MismaFila = cUtilCadena.Str2Int(AuxValParts(4), DEFAULT_Umbral_MismaFila) * aUDsPlan2Pixels
        If AuxValParts.Length > 5 Then aChar2VBUnits = cUtilCadena.Str2Int(AuxValParts(5), DEFAULT_Char2Pixels) * aUDsPlan2Pixels

    End Sub
    ''' <summary>
    ''' Builds a default string in the same pipe layout that CargarConfiguracion reads, with
    ''' unscaled values and a trailing pipe.
    ''' </summary>
    Shared Function DEFAULT_CONFIG() As String

        DEFAULT_CONFIG = DEFAULT_UDsPlan2Pixels.ToString() & "|" & DEFAULT_CienXCien & "|" & DEFAULT_MaxNCol & "|" & DEFAULT_Umbral & "|" & DEFAULT_Umbral_MismaFila & "|" & DEFAULT_Umbral_MismaFila & "|"

    End Function


    Shared Function GenerarEsquemaXML_ConvertirAResponsive(acom As cComunArea, NBFormulario As String) As Collection
        Try
            ' Same starting values as the instance field initializers; CargarConfiguracion
            ' overwrites only the ones present in configuration.
            Dim UDsPlan2Pixels As Integer = DEFAULT_UDsPlan2Pixels
            Dim CienXCien As Integer = DEFAULT_CienXCien * DEFAULT_UDsPlan2Pixels
            Dim MaxNCol As Integer = DEFAULT_MaxNCol
            Dim Umbral As Integer = 10 * DEFAULT_UDsPlan2Pixels
            Dim Umbral_MismaFila As Integer = 5 * DEFAULT_UDsPlan2Pixels
            Dim Char2VBUnits As Integer = 5 * DEFAULT_UDsPlan2Pixels

            CargarConfiguracion(acom, UDsPlan2Pixels, CienXCien, MaxNCol, Umbral, Umbral_MismaFila, Char2VBUnits)

            'Devolveremos una Coleccion de formularios

            Dim Sel As cSelect_ = TodosLosFormularios_ProporcionesAbsolutas(acom, NBFormulario)
            ' Routing indexes: Formularios maps form name to generator, Tipos maps type id to type
            ' data, and TABs, Campos and Eds map a tab id, "form|field" key or design element id
            ' to the generator that owns it.
            Dim Formularios As New Collection
            Dim Tipos As New Collection
            Dim TABs As New Collection
            Dim CamposTAB As New Collection
            Dim Campos As New Collection
            Dim Eds As New Collection


            While Not Sel.EOF

                Dim Pl2 As New cEsquemaXMLGenerador_Formulario_XML3(acom, UDsPlan2Pixels, CienXCien, MaxNCol, Umbral, Umbral_MismaFila, Char2VBUnits)


                ' Form names are matched everywhere after lower-casing, trimming and removing
                ' spaces, e.g. " Mi Form " becomes "miform".
                Dim nbf As String = Sel.Campo("CATALOGFORMULARIODESIGNER").ToString.ToLower.Trim.Replace(" ", String.Empty)

                ' A repeated form name is skipped, and a form whose row fails LoadFormXRow is left
                ' out, so none of its later rows find a generator.
                If Not Formularios.Contains(nbf) AndAlso Pl2.LoadFormXRow(Sel) Then
                    Formularios.Add(Pl2, Pl2.Id)
                End If

                Sel.MoveNext()
            End While
            Sel.Close()

            'Cargamos las condicionalidades
            Sel = acom.BaseDatos.Select_AllRows(acom.DataModel.CATALOGFORMULARIODESIGNERCONDICIONAL, , "CATALOGFORMULARIODESIGNER", , CDebugItem.eTipoCodigo.CriticalPoint, "GenerarEsquemaXML_Formularios_XML3")
            While Not Sel.EOF

                Dim nbf As String = Sel.Campo("CATALOGFORMULARIODESIGNER").ToString.ToLower.Trim.Replace(" ", String.Empty)
                If Formularios.Contains(nbf) Then
                    CType(Formularios(nbf), cEsquemaXMLGenerador_Formulario_XML3).pLoadFormularioDinamicoXRow(Sel)
                End If

                Sel.MoveNext()
            End While

            ' Each validator row becomes a "dynavalidador" attribute plus a calculo child on the
            ' form node.
            Sel = acom.BaseDatos.Select_AllRows(acom.DataModel.CATALOGFORMULARIODESIGNERVALIDADOR, , "CATALOGFORMULARIODESIGNER", , CDebugItem.eTipoCodigo.CriticalPoint, "GenerarEsquemaXML_Formularios_XML3")
            While Not Sel.EOF

                Dim nbf As String = Sel.Campo("CATALOGFORMULARIODESIGNER").ToString.ToLower.Trim.Replace(" ", String.Empty)
                If Formularios.Contains(nbf) Then
                    CType(Formularios(nbf), cEsquemaXMLGenerador_Formulario_XML3).pLoadValidadorDelFormularioXRow(Sel)
                End If

                Sel.MoveNext()
            End While

            'Cargamos las PAs de la tabla anexa del formulario
            'Antes de cargar los elementos de los tabs
            Sel = acom.BaseDatos.Select_AllRows(acom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA_PA, , "CATALOGFORMULARIODESIGNER", , CDebugItem.eTipoCodigo.CriticalPoint, "GenerarEsquemaXML_Formularios_XML3")
            ' Form PAs go in before tabs and fields so that a "width" PA can set CienXCien and an
            ' "update_date" PA can clear ConvertirAResponsive first.
            While Not Sel.EOF

                Dim nbf As String = Sel.Campo("catalogformulariodesigner").ToString.ToLower.Trim.Replace(" ", String.Empty)
                If Formularios.Contains(nbf) Then
                    CType(Formularios(nbf), cEsquemaXMLGenerador_Formulario_XML3).LoadPAFormXRow(Sel)
                End If

                Sel.MoveNext()
            End While
            Sel.Close()


            '---------------------------------------------------------------------
            '---------------------------------------------------------------------
            'Cargamos los tipos Macro
            Sel = TodosLosTiposDeDato(acom, NBFormulario)
            While Not Sel.EOF

                Dim varId As String = Sel.Campo("id").ToString

                If Not Tipos.Contains(varId) Then
                    Dim aux As New cDPLAN_AuxTipo_XML3
                    If aux.LoadXRow(Sel) Then
                        Tipos.Add(aux, aux.id)
                    End If
                End If

                Sel.MoveNext()
            End While
            Sel.Close()

            'Cargamos las PAS de los tipos Macro
            Sel = TodasLasPADeLTipoDeDatos(acom)
            While Not Sel.EOF

                Dim IdTipo As String = Sel.Campo("TIPOID").ToString

                If Tipos.Contains(IdTipo) Then
                    CType(Tipos(IdTipo), cDPLAN_AuxTipo_XML3).Load_PAXRow(IdTipo, Sel)
                End If

                Sel.MoveNext()
            End While
            Sel.Close()

            'Cargamos los tabs
            'Cargamos las solapas y las metemos en la coleccion Solapas
            Sel = TodosLosBloquesYTabs(acom)
            While Not Sel.EOF
                Dim nbf As String = Sel.Campo("catalogformulariodesigner").ToString.ToLower.Trim.Replace(" ", String.Empty)
                Dim aIdTab = Sel.Campo("id").ToString
                If Formularios.Contains(nbf) Then
                    Dim F As cEsquemaXMLGenerador_Formulario_XML3 = CType(Formularios(nbf), cEsquemaXMLGenerador_Formulario_XML3)
                    F.LoadTabXRow(Sel)
                    If Not TABs.Contains(aIdTab) Then
                        TABs.Add(F, aIdTab)
                    End If
                End If


                Sel.MoveNext()
            End While
            Sel.Close()

            'Cargamos las PAs de los tabs
            Sel = acom.BaseDatos.Select_AllRows(acom.DataModel.CATALOGFORMULARIOTAB_PA, , Nothing, , CDebugItem.eTipoCodigo.CriticalPoint, "GenerarEsquemaXML_Formularios_XML3")
            While Not Sel.EOF

                Dim aNBPA As String = Sel.Campo("propiedad").ToString.ToLower.Trim
                Dim aIdTab As String = Sel.Campo("tabid").ToString
                If TABs.Contains(aIdTab) Then
                    CType(TABs(aIdTab), cEsquemaXMLGenerador_Formulario_XML3).LoadSolapas_PAXRow(aIdTab, Sel)
                End If


                Sel.MoveNext()
            End While
            Sel.Close()


            'Creamos La solapa generica para los campos que no pertenezcan a ninguna solapa
            Dim BD As cBaseDatos = acom.BaseDatos
            ' Forms that appear in no tab link get a generic tab and block, which later receives
            ' all their fields and design elements.
            Sel = New cSelect_(BD, "SELECT CATALOGFORMULARIODESIGNER FROM " & acom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA & " WHERE CATALOGFORMULARIODESIGNER NOT IN (SELECT CATALOGFORMULARIODESIGNER FROM " & acom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXATAB & ")")
            While Not Sel.EOF
                Dim NBFormulario2 As String = Sel.Campo("catalogformulariodesigner").ToString.ToLower.Trim.Replace(" ", String.Empty)
                If Formularios.Contains(NBFormulario2) Then
                    CType(Formularios(NBFormulario2), cEsquemaXMLGenerador_Formulario_XML3).CreateGenericTab(Sel)
                End If
                Sel.MoveNext()
            End While
            Sel.Close()

            'Cargamos los elementos CAMPOS
            Sel = acom.BaseDatos.Select_AllRows(acom.DataModel.CATALOGFORMULARIODESIGNER, , Nothing, , CDebugItem.eTipoCodigo.CriticalPoint, "GenerarEsquemaXML_Formularios_XML3")
            While Not Sel.EOF

                ' In this table the form name is in the "nombre" column; the "form|field" key
                ' built here must match the key LoadCampoXRow stores in pCampos and pCamposInfo.
                Dim nbf As String = Sel.Campo("nombre").ToString.ToLower.Trim.Replace(" ", String.Empty)
                Dim aNBF_NBCAMPO As String = nbf & "|" & Sel.Campo("campo").ToString.ToLower.Trim
                If Formularios.Contains(nbf) Then
                    Dim F As cEsquemaXMLGenerador_Formulario_XML3 = CType(Formularios(nbf), cEsquemaXMLGenerador_Formulario_XML3)
                    F.LoadCampoXRow(Sel, Tipos)
                    If Not Campos.Contains(aNBF_NBCAMPO) Then
                        Campos.Add(F, aNBF_NBCAMPO)
                    End If
                End If


                Sel.MoveNext()
            End While
            Sel.Close()

            'Cargamos las PAs  
            Sel = acom.BaseDatos.Select_AllRows(acom.DataModel.CATALOGFORMULARIODESIGNER_PA, , Nothing, , CDebugItem.eTipoCodigo.CriticalPoint, "GenerarEsquemaXML_Formularios_XML3")
            While Not Sel.EOF

                Dim aNBPA As String = Sel.Campo("propiedad").ToString.ToLower.Trim
                Dim aNBF_NBCAMPO As String = Sel.Campo("nombre").ToString.ToLower.Trim.Replace(" ", String.Empty) & "|" & Sel.Campo("campo").ToString.ToLower.Trim
                If Campos.Contains(aNBF_NBCAMPO) Then
                    CType(Campos(aNBF_NBCAMPO), cEsquemaXMLGenerador_Formulario_XML3).LoadCampo_PAXRow(aNBF_NBCAMPO, Sel)
                End If


                Sel.MoveNext()
            End While
            Sel.Close()

            'Cargamos las relaciones de los Campos Vinculados a Tabs
            Sel = acom.BaseDatos.Select_AllRows(acom.DataModel.CATALOGFORMULARIODESIGNERCAMPOTAB, , Nothing, , CDebugItem.eTipoCodigo.CriticalPoint, "GenerarEsquemaXML_Formularios_XML3")
            While Not Sel.EOF

                Dim nbf As String = Sel.Campo("nombre").ToString.ToLower.Trim.Replace(" ", String.Empty)
                Dim IdTab As String = Sel.Campo("CatalogFormularioTab").ToString
                Dim aNBF_NBCAMPO As String = nbf & "|" & Sel.Campo("campo").ToString.ToLower.Trim
                If Campos.Contains(aNBF_NBCAMPO) Then
                    CType(Campos(aNBF_NBCAMPO), cEsquemaXMLGenerador_Formulario_XML3).RelaccionarCampoYTab(aNBF_NBCAMPO, IdTab)
                End If


                Sel.MoveNext()
            End While
            Sel.Close()

            'Cargamos los elementos EDS
            Sel = acom.BaseDatos.Select_AllRows(acom.DataModel.CATALOGFORMULARIODESIGNERELEMENTODISENO, , "FORMULARIO,DISTELEMTOP,DISTELEMLEFT", , CDebugItem.eTipoCodigo.CriticalPoint, "GenerarEsquemaXML_Formularios_XML3")
            While Not Sel.EOF

                Dim nbf As String = Sel.Campo("formulario").ToString.ToLower.Trim.Replace(" ", String.Empty)
                Dim aIdEDs As String = Sel.Campo("id").ToString
                Dim aNBF_Ids As String = nbf & "|" & aIdEDs
                If Formularios.Contains(nbf) Then
                    Dim F As cEsquemaXMLGenerador_Formulario_XML3 = CType(Formularios(nbf), cEsquemaXMLGenerador_Formulario_XML3)
                    F.LoadEdXRow(Sel, Tipos)
                    ' Eds is keyed by element id alone, so a second form using the same id does
                    ' not replace the first owner here.
                    If Not Eds.Contains(aIdEDs) Then
                        Eds.Add(F, aIdEDs)
                    End If
                End If


                Sel.MoveNext()
            End While
            Sel.Close()

            'Cargamos las PAs de las EDs
            Sel = acom.BaseDatos.Select_AllRows(acom.DataModel.CATALOGFORMULARIODESIGNERELEMENTODISENO_PA, , Nothing, , CDebugItem.eTipoCodigo.CriticalPoint, "GenerarEsquemaXML_Formularios_XML3")
            While Not Sel.EOF

                Dim aNBPA As String = Sel.Campo("propiedad").ToString.ToLower.Trim
                Dim aIdEd As String = Sel.Campo("edid").ToString
                If Eds.Contains(aIdEd) Then
                    CType(Eds(aIdEd), cEsquemaXMLGenerador_Formulario_XML3).LoadEd_PAXRow(aIdEd, Sel)
                End If


                Sel.MoveNext()
            End While
            Sel.Close()


            'Cargamos los CALCULOS
            Sel = acom.BaseDatos.Select_AllRows(acom.DataModel.CATALOGFORMULARIODESIGNERCALCULO, , "CATALOGFORMULARIODESIGNER,CAMPO", , CDebugItem.eTipoCodigo.CriticalPoint, "GenerarEsquemaXML_Formularios_XML3")
            While Not Sel.EOF

                Dim nbf As String = Sel.Campo("catalogformulariodesigner").ToString.ToLower.Trim.Replace(" ", String.Empty)
                Dim aNBCampo As String = Sel.Campo("campo").ToString.ToString.ToLower.Trim
                If aNBCampo.StartsWith("_") Then
                    'Es un calculo de una ED
                    Dim aIdEd As String = aNBCampo.Substring(1, aNBCampo.Length - 1)
                    If Eds.Contains(aIdEd) Then
                        Dim ED As cEsquemaXMLGenerador_Formulario_XML3 = CType(Eds(aIdEd), cEsquemaXMLGenerador_Formulario_XML3)
                        ' A design element id owned by another form is not given this calculation;
                        ' a warning is added on the owning generator instead.
                        If ED.Nombre.ToLower.Trim.Replace(" ", String.Empty) <> nbf Then
                            ED.Warnings.Append(acom.GetWord("Se ha omitido un posible calculo repetido. ID=" & aIdEd, Nothing))
                        Else
                            ED.LoadEd_calculosXRow(aIdEd, Sel)
                        End If
                    End If


                ElseIf aNBCampo.StartsWith("^") Then
                    'Es un calculo referido a un TAB
                    Dim aIdTab As String = aNBCampo.Substring(1, aNBCampo.Length - 1)
                    If TABs.Contains(aIdTab) Then
                        Dim F As cEsquemaXMLGenerador_Formulario_XML3 = CType(TABs(aIdTab), cEsquemaXMLGenerador_Formulario_XML3)
                        ' A tab calculation for a form that does not own the tab is dropped
                        ' without a warning.
                        If F.Nombre.ToLower.Trim.Replace(" ", String.Empty) = nbf Then
                            F.LoadSolapas_calculosXRow(aIdTab, Sel)
                        End If
                    End If
                ElseIf nbf = aNBCampo Then
                    'Es un calculo del formulario
                    If Formularios.Contains(nbf) Then
                        CType(Formularios(nbf), cEsquemaXMLGenerador_Formulario_XML3).LoadcalculosXRow(Sel)
                    End If
                Else
                    'Es un calculo de un CAMPO
                    Dim aNBFCampo As String = nbf & "|" & aNBCampo
                    If Campos.Contains(aNBFCampo) Then
                        CType(Campos(aNBFCampo), cEsquemaXMLGenerador_Formulario_XML3).LoadCampos_calculosXRow(aNBFCampo, Sel)
                    End If

                End If

                Sel.MoveNext()
            End While
            Sel.Close()

            'En base a los tabs cargados y su ordenacion asignamos cada elemento a su bloque
            Dim F2 As cEsquemaXMLGenerador_Formulario_XML3

            ' Per form, order matters: blocks must be built before hidden fields are moved, and
            ' widths must be known before column counts are computed.
            For Each F2 In Formularios
                '--CAMPOS:
                F2.AsignarElementosABloques2()


                F2.TratamientoDeCamposOcultos()

                'Calcular el maximo ancho y el ncol de cada elemento
                'relativo a su bloque padre
                F2.CalcularCienXCien(Formularios)

                F2.CalcularNColElementos()

            Next
            Return Formularios
        Catch ex As Exception
            ' Errors are reported without rethrowing, and the caller receives Nothing instead of a
            ' partial collection.
            cClaseBase.TrataErrorSTATIC(ex, acom, "GenerarEsquemaXML_Formularios_XML3", False)
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Replaces the stored XML of this form: rows named "&lt;normalized name&gt;.xml" are deleted,
    ''' then one row with the schema id and pDoc.InnerXml is inserted; returns False if either step
    ''' throws.
    ''' </summary>
    Public Overridable Function SaveForm2EsquemaXML(MiEsquemaXMLId As String) As Boolean
        Try
            Dim Nombre As String = (MyBase.pNombre.ToLower.Trim.Replace(" ", String.Empty) & ".xml")

            Dim Q As cQueryGen = NewQueryGen

            Q.TipoOperacion = cQueryGen.eTipoOperacion._Delete
            Q.Table = "SYS_ESQUEMAXML_ARCHIVO"
            Q.Parameters.Add(New cQueryGen.cParam("PNBF", Nombre, cQueryGen.eTipoDato._Varchar))
            ' The delete matches on NOMBRE alone, so it removes rows of that name whatever their
            ' IDESQUEMA.
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("NOMBRE", cQueryGen.eTipoCond._Igual, New cQueryGen.cExpParameter(Q.BuscaParam("PNBF"))))
            Q.DbgTipo = CDebugItem.eTipoCodigo.CriticalPoint
            Q.DbgInfo = DbgInfo("SaveForm2EsquemaXML", MiEsquemaXMLId)
            Q.Build_And_Execute_Delete()


            Q = NewQueryGen

            Q.TipoOperacion = cQueryGen.eTipoOperacion._Insert
            Q.Table = "SYS_ESQUEMAXML_ARCHIVO"

            Q.Values.Add(New cQueryGen.cParam2Insert("PFNB", Nombre, cQueryGen.eTipoDato._Varchar, "NOMBRE"))
            ' CInt throws for a non-numeric schema id, which ends in the Catch and returns False
            ' after the delete has already run.
            Q.Values.Add(New cQueryGen.cParam2Insert("PIDEX", CInt(MiEsquemaXMLId), cQueryGen.eTipoDato._Integer, "IDESQUEMA"))
            Q.Values.Add(New cQueryGen.cParam2Insert("PXML", pDoc.InnerXml, cQueryGen.eTipoDato._Varchar, "XML"))

            Q.DbgTipo = CDebugItem.eTipoCodigo.CriticalPoint
            Q.DbgInfo = DbgInfo("SaveForm2EsquemaXML", Nombre)
            Q.Build_And_Execute_Insert_And_GetId("ID")

            Return True
        Catch ex As Exception
            TrataError(ex, "Save2EsquemaXML", "", False)
            Return False
        End Try
    End Function


#Region "Load XML3"


    ''' <summary>
    ''' Loads one form's header row directly by name instead of through the shared bulk load.
    ''' </summary>
    Public Overridable Function LoadXId(aNombre As String) As Boolean
        Me.pId = aNombre
        Dim Sel As cSelect_ = Me.BaseDatos.Select_AllColumnsXId(MiCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXA, , "CATALOGFORMULARIODESIGNER", aNombre, cQueryGen.eTipoDato._Varchar, , CDebugItem.eTipoCodigo.CriticalPoint, DbgInfo("LoadXId", aNombre))
        Return LoadFormXRow(Sel)

    End Function

    Public Overridable Function pLoadFormularioDinamico() As Boolean
        Dim Sel As cSelect_ = Me.BaseDatos.Select_AllColumnsXId(MiCom.DataModel.CATALOGFORMULARIODESIGNERCONDICIONAL, , "CATALOGFORMULARIODESIGNER", Me.pNombre, cQueryGen.eTipoDato._Varchar, , CDebugItem.eTipoCodigo.CriticalPoint, DbgInfo("pLoadFormularioDinamico", Me.pNombre))
        Return pLoadFormularioDinamicoXRow(Sel)
    End Function


    ''' <summary>
    ''' No row leaves the form node unchanged and still returns True; a later call overwrites the
    ''' same "dynaform" attribute.
    ''' </summary>
    Public Overridable Function pLoadFormularioDinamicoXRow(ByRef Sel As cSelect_) As Boolean

        If Sel.EOF Then Return True

        Me.pNodoFormulario.SetAttribute("dynaform", Sel.Campo("dynaform").ToString)

        Return True

    End Function

    Public Overridable Function pLoadValidadorDelFormulario() As Boolean
        Dim Sel As cSelect_ = Me.BaseDatos.Select_AllColumnsXId(MiCom.DataModel.CATALOGFORMULARIODESIGNERVALIDADOR, , "CATALOGFORMULARIODESIGNER", Me.pNombre, cQueryGen.eTipoDato._Varchar, , CDebugItem.eTipoCodigo.CriticalPoint, DbgInfo("pLoadValidadorDelFormulario", Me.pNombre))
        Return pLoadValidadorDelFormularioXRow(Sel)
    End Function


    Public Overridable Function pLoadValidadorDelFormularioXRow(ByRef Sel As cSelect_) As Boolean

        ' A missing row or an empty validator script is not an error and adds nothing.
        If Sel.EOF Then Return True
        Dim aCalculo As String = Sel.CampoSiExiste("dynavalidador", String.Empty).ToString
        If cUtilCadena.IsNull(aCalculo) Then Return True

        'La condicionalidad se implementara como un calculo ordinario
        Dim aTIPO As String = CInt(eTipoCalculo.ValidadorDeFomulario).ToString
        ' The id repeats the form name twice and ends with the validator type, e.g.
        ' "pedidos|pedidos|<tipo>", matching the "form|field|tipo" pattern that LoadcalculosXRow
        ' uses for form calculations.
        Dim aIdCampo As String = Sel.Campo("CATALOGFORMULARIODESIGNER").ToString.ToLower.Trim.Replace(" ", String.Empty) & "|" & Sel.Campo("CATALOGFORMULARIODESIGNER").ToString.ToLower.Trim.Replace(" ", String.Empty) & "|" & aTIPO
        Me.pNodoFormulario.SetAttribute("dynavalidador", aCalculo)


        Dim nc As XmlElement = pDoc.CreateElement("calculo")
        pNodoFormulario.AppendChild(nc)

        nc.SetAttribute("id", aIdCampo)
        nc.SetAttribute("padreid", pId)
        nc.SetAttribute("tipo", aTIPO)
        nc.SetAttribute("calculo", aCalculo)

        Return True

    End Function


    ''' <summary>
    ''' Sets pId and pNombre to the normalized form name and copies the header columns onto the form
    ''' node, using empty values for absent columns; on an exception the function returns False by
    ''' default.
    ''' </summary>
    Public Overridable Function LoadFormXRow(ByRef Sel As cSelect_) As Boolean
        Try

            ' Later routing in the shared generator looks this form up by this same normalized
            ' name.
            pId = Sel.Campo("CATALOGFORMULARIODESIGNER").ToString.ToLower.Trim.Replace(" ", String.Empty)


            pNombre = pId
            pNodoFormulario.SetAttribute("id", pNombre)


            pNodoFormulario.SetAttribute("tablaanexa", Sel.CampoSiExiste("tablaanexa", String.Empty).ToString.ToUpper)
            pNodoFormulario.SetAttribute("nbcampoid", Sel.CampoSiExiste("nbcampoid", String.Empty).ToString.ToUpper)
            pNodoFormulario.SetAttribute("nombreexterno", Sel.CampoSiExiste("nombreexterno", String.Empty).ToString)
            pNodoFormulario.SetAttribute("nbbtablaoriginal", Sel.CampoSiExiste("nbbtablaoriginal", String.Empty).ToString.ToUpper)
            pNodoFormulario.SetAttribute("ayuda", Sel.CampoSiExiste("ayuda", String.Empty).ToString)
            pNodoFormulario.SetAttribute("sqlcamposvista", Sel.CampoSiExiste("sqlcamposvista", String.Empty).ToString)
            pNodoFormulario.SetAttribute("dynaplantilla", Sel.CampoSiExiste("dynaplantilla", String.Empty).ToString)

            pNodoFormulario.SetAttribute("triggeralter", Sel.CampoSiExiste("triggeralter", String.Empty).ToString)


            'Estilo
            pNodoFormulario.SetAttribute("estilo", Sel.CampoSiExiste("estilo", String.Empty).ToString)

            'Modo de calculo
            pNodoFormulario.SetAttribute("modocalculo", Sel.CampoSiExiste("modocalculo", String.Empty).ToString)


            'Si tiene padre  
            pNodoFormulario.SetAttribute("nombrepadreid", Sel.CampoSiExiste("nombrepadreid", String.Empty).ToString)
            pNodoFormulario.SetAttribute("omitirpadreid", Sel.CampoNumSiExiste("omitirpadreid", 0).ToString)

            pNodoFormulario.SetAttribute("condiferencias", Sel.CampoNumSiExiste("condiferencias", 0).ToString)

            'Columnas por defecto de formulario:

            pNodoFormulario.SetAttribute("ncol", CStr(Sel.CampoNumSiExiste("ncol", Nothing)))

            ' Loads the dynamic-form setting with its own query; the shared generator's bulk pass
            ' may set the same attribute again.
            pLoadFormularioDinamico()
            pNodoFormulario.SetAttribute("version", 3)

            Return True
        Catch ex As Exception
            TrataError(ex, "LoadXRow. (formulario:" & pId & ")", "", False)
        End Try
    End Function


    ''' <summary>
    ''' Adds a form-level calculo node with id "form|field|tipo"; include blocks in the script are
    ''' expanded before it is stored, "tipo" and "orden" default to 0 and "asincrono" defaults to 1.
    ''' </summary>
    Public Overridable Sub LoadcalculosXRow(ByRef Sel As cSelect_)
        Try
            Dim NC As System.Xml.XmlElement = pDoc.CreateElement("calculo")
            pNodoFormulario.AppendChild(NC)

            Dim aId As String = Sel.Campo("catalogformulariodesigner").ToString.ToLower.Trim.Replace(" ", String.Empty) & "|" & Sel.Campo("CAMPO").ToString.ToLower.Trim.Replace(" ", String.Empty) & "|" & Sel.Campo("TIPO").ToString
            NC.SetAttribute("id", aId)
            NC.SetAttribute("padreid", pId)

            NC.SetAttribute("tipo", Sel.CampoNumSiExiste("tipo", 0))
            Dim aCalculo As Object = Sel.CampoSiExiste("calculo", String.Empty).ToString
            aCalculo = cCalculoScriptEvaluator.SustituirIncludes(aCalculo, Nothing, MiCom)
            NC.SetAttribute("calculo", aCalculo)
            NC.SetAttribute("orden", Sel.CampoNumSiExiste("orden", 0))
            NC.SetAttribute("asincrono", Sel.CampoNumSiExiste("asincrono", 1))

        Catch ex As Exception
            TrataError(ex, "LoadcalculosXRow. (formulario:" & pId & ")", "", False)
        End Try

    End Sub


    ''' <summary>
    ''' Appends a "pa" node with id "form|property"; a numeric "width" value also sets CienXCien and
    ''' PAAncho, scaled by the default of 15 rather than the configured UDsPlan2Pixels, e.g. 80
    ''' gives 1200.
    ''' </summary>
    Public Overridable Sub LoadPAXRow(ByRef Sel As cSelect_)
        Try

            Dim NCampo As XmlElement = pDoc.CreateElement("pa")
            Dim aId As String = Sel.Campo("catalogformulariodesigner").ToString.ToLower.Trim.Replace(" ", String.Empty) & "|" & Sel.Campo("propiedad").ToString.ToLower.Trim
            Dim aNombrePA As String = Sel.CampoSiExiste("propiedad", Nothing).ToString.ToLower.Trim
            Dim aValorPA As String = Sel.CampoSiExiste("valor", Nothing).ToString

            If aNombrePA = "width" And IsNumeric(aValorPA) Then
                CienXCien = aValorPA * DEFAULT_UDsPlan2Pixels
                PAAncho = aValorPA * DEFAULT_UDsPlan2Pixels
            End If

            pNodoFormulario.AppendChild(NCampo)
            NCampo.SetAttribute("id", aId)
            NCampo.SetAttribute("padreid", pId)
            NCampo.SetAttribute("nombre", aNombrePA)
            NCampo.SetAttribute("valor", aValorPA)
            NCampo.SetAttribute("sql", Sel.CampoSiExiste("sql", Nothing).ToString)


        Catch ex As Exception
            TrataError(ex, "LoadPAXRow (formulario:" & pId & ")", "", False)
        End Try
    End Sub
    ''' <summary>
    ''' Same as LoadPAXRow, and an "update_date" property also turns off ConvertirAResponsive for
    ''' this form.
    ''' </summary>
    Public Overridable Sub LoadPAFormXRow(ByRef Sel As cSelect_)
        Me.LoadPAXRow(Sel)

        If Sel.CampoSiExiste("propiedad", Nothing).ToString.ToLower.Trim = "update_date" Then
            Me.ConvertirAResponsive = False
        End If
    End Sub

    ''' <summary>
    ''' Adds a tab node with a root block "BT"+tab id, and records the tab, its root block and a
    ''' root cBloqueInfo keyed by tab id; a repeated tab id adds another tab node, but the indexes
    ''' keep the first.
    ''' </summary>
    Public Overridable Sub LoadTabXRow(ByRef Sel As cSelect_)
        Try

            Dim nodoTab As XmlElement = pDoc.CreateElement("tab")
            pNodoFormulario.AppendChild(nodoTab)


            Dim TabId As String = Sel.CampoSiExiste("id", String.Empty).ToString.Trim

            nodoTab.SetAttribute("catalogformulariodesigner", pNombre)
            nodoTab.SetAttribute("id", TabId)
            nodoTab.SetAttribute("orden", Sel.CampoNumSiExiste("orden", 0))

            nodoTab.SetAttribute("titulo", Sel.CampoSiExiste("titulo", Nothing).ToString)
            nodoTab.SetAttribute("cssclass", Sel.CampoSiExiste("cssclass", Nothing).ToString)

            'ncol y primero en linea (para calcular, no para escribir)
            Dim ncolBloqueAGenerar As Integer = Sel.CampoNumSiExiste("ncol", -1)
            Dim pELBloqueAGenerar As Integer = Sel.CampoNumSiExiste("primeroEnlinea", -1)

            If Not Me.pSolapas.Contains(TabId) Then
                Me.pSolapas.Add(nodoTab, TabId)
            End If

            Dim NodoBloqueAutoGenerado As XmlElement = pDoc.CreateElement("bloque")

            'Generamos un Id Unico para el Bloque
            Dim Bid As String = "BT" & TabId
            NodoBloqueAutoGenerado.SetAttribute("id", Bid)
            NodoBloqueAutoGenerado.SetAttribute("padreid", Nothing)
            NodoBloqueAutoGenerado.SetAttribute("visible", 1)
            NodoBloqueAutoGenerado.SetAttribute("orden", Sel.CampoNumSiExiste("orden", 0))

            ' The root block always spans the full MaxNCol grid; the tab's own ncol is kept only
            ' on the cBloqueInfo.
            NodoBloqueAutoGenerado.SetAttribute("ncol", DEFAULT_MaxNCol)

            nodoTab.AppendChild(NodoBloqueAutoGenerado)


            If Not Me.pBloquesXTab.Contains(TabId) Then
                Me.pBloquesXTab.Add(NodoBloqueAutoGenerado, TabId)
            End If

            Dim Btemp As cBloqueInfo = Nothing

            If Not Me.pEstructuraBloqueInfoXTab.Contains(TabId) Then
                ' No design element is passed, so the root block has no rectangle and accepts
                ' every field and design element offered to it.
                Btemp = New cBloqueInfo(Bid, TabId, Me, NodoBloqueAutoGenerado, Nothing, ncolBloqueAGenerar, pELBloqueAGenerar)
                Btemp.IdTab = TabId

                Me.pEstructuraBloqueInfoXTab.Add(Btemp, TabId)
            End If


        Catch ex As Exception
            TrataError(ex, "LoadXRow. (formulario:" & pId & ")", "", False)
        End Try

    End Sub
    ''' <summary>
    ''' Crear Una Solapa generica y un bloque generico para los campos que no tengan solapas pero esten en un formulario con solapas
    ''' </summary>
    ''' <param name="Sel"></param>
    ''' <remarks></remarks>
    Public Overridable Sub CreateGenericTab(ByRef Sel As cSelect_)
        ' Builds one tab and block for a form without tabs; while the block info created here
        ' exists, LoadEdXRow, AsignarElementosABloques2, MaxWidthXFormulario and
        ' CalcularNColElementos use it instead of the per-tab blocks.
        Try
            'Crear Solapa
            pSolapaAutoGeneradaParaElFormulario = pDoc.CreateElement("tab")
            Me.pNodoFormulario.AppendChild(pSolapaAutoGeneradaParaElFormulario)
            pSolapaAutoGeneradaParaElFormulario.SetAttribute("catalogformulariodesigner", pNombre)
            pSolapaAutoGeneradaParaElFormulario.SetAttribute("id", Nothing)
            pSolapaAutoGeneradaParaElFormulario.SetAttribute("orden", "0")
            pSolapaAutoGeneradaParaElFormulario.SetAttribute("titulo", Nothing)


            'Crear Bloque
            Me.pBloqueAutoGeneradoParaElFormulario = pDoc.CreateElement("bloque")

            'Generamos un Id Unico para el Bloque
            Dim Bid As String = "BA" & pNewId()
            pBloqueAutoGeneradoParaElFormulario.SetAttribute("id", Bid)
            pBloqueAutoGeneradoParaElFormulario.SetAttribute("padreid", Nothing)
            pBloqueAutoGeneradoParaElFormulario.SetAttribute("orden", Sel.CampoNumSiExiste("orden", 0))
            pBloqueAutoGeneradoParaElFormulario.SetAttribute("primeroenlinea", 1)
            pBloqueAutoGeneradoParaElFormulario.SetAttribute("ncol", DEFAULT_MaxNCol)
            pBloqueAutoGeneradoParaElFormulario.SetAttribute("visible", 1)


            Me.pSolapaAutoGeneradaParaElFormulario.AppendChild(pBloqueAutoGeneradoParaElFormulario)

            ' ncol and first-in-line are -1, so both are computed later, and the block has no
            ' rectangle, so it accepts everything.
            Me.pBloqueInfoAutoGeneradoParaElFormulario = New cBloqueInfo(Bid, String.Empty, Me, pBloqueAutoGeneradoParaElFormulario, Nothing, -1, -1)
            Me.pBloqueInfoAutoGeneradoParaElFormulario.NodoBloque = pBloqueAutoGeneradoParaElFormulario


        Catch ex As Exception
            TrataError(ex, "LoadXRow. (formulario:" & pId & ")", "", False)
        End Try

    End Sub


    ''' <summary>
    ''' Appends a tab PA node with id "tab|property"; PAs for tabs this form did not load are
    ''' ignored.
    ''' </summary>
    Public Overridable Sub LoadSolapas_PAXRow(ByVal aIdSolapa As String, ByRef Sel As cSelect_)
        Try


            If Not Me.pSolapas.Contains(aIdSolapa) Then Exit Sub


            Dim NodoPA As XmlElement = pDoc.CreateElement("pa")
            CType(Me.pSolapas(aIdSolapa), XmlElement).AppendChild(NodoPA)


            Dim propiedadpa As String = Sel.CampoSiExiste("propiedad", Nothing).ToString.ToLower.Trim
            Dim Valor As String = Sel.CampoSiExiste("valor", Nothing).ToString
            Dim SQL As String = Sel.CampoSiExiste("sql", Nothing).ToString

            NodoPA.SetAttribute("id", aIdSolapa & "|" & propiedadpa)
            NodoPA.SetAttribute("padreid", aIdSolapa)


            NodoPA.SetAttribute("nombre", propiedadpa)
            NodoPA.SetAttribute("valor", Valor)
            NodoPA.SetAttribute("sql", SQL)


        Catch ex As Exception
            TrataError(ex, "LoadSolapas_PAXRow (formulario:" & pId & ")", "", False)
        End Try
    End Sub

    ''' <summary>
    ''' Appends a synthetic PA node with id "field|property"; the property name is lower-cased and
    ''' trimmed, and the name goes in "propiedad" rather than the "nombre" attribute that the other
    ''' PA writers use.
    ''' </summary>
    Public Sub AddPA_AUX(ByRef Nodo As XmlElement, ByVal CampoId As String, ByVal propiedad As String, ByRef valor As String)

        Dim NodoPA As XmlElement = pDoc.CreateElement("pa")

        propiedad = propiedad.ToLower.Trim

        Nodo.AppendChild(NodoPA)
        NodoPA.SetAttribute("id", CampoId & "|" & propiedad)
        NodoPA.SetAttribute("padreid", CampoId)

        NodoPA.SetAttribute("propiedad", propiedad)
        NodoPA.SetAttribute("valor", valor)
    End Sub

    ''' <summary>
    ''' Builds the campo node and its cCampoInfo for one field row, works out the label position and
    ''' layout width, and grows the form's absolute extents; a row that cTipoCampo.Load rejects is
    ''' skipped entirely.
    ''' </summary>
    Public Overridable Sub LoadCampoXRow(ByRef Sel As cSelect_, Tipos As Collection)
        Try

            ' Key "form|field", e.g. "pedidos|cliente"; the shared generator and the calculation
            ' and PA loaders use the same key.
            Dim CampoId As String = Sel.Campo("nombre").ToString.ToLower.Trim.Replace(" ", String.Empty) & "|" & Sel.Campo("campo").ToString.ToLower.Trim

            Dim NCampo As XmlElement = pDoc.CreateElement("campo")

            Dim aTipoCampo As String = Sel.CampoSiExiste("tipo", String.Empty).ToString.Trim
            Dim aTipoControl As String = aTipoCampo


            Dim TipoCampo As New cCatalogProcesoCampo(MiCom, True)


            If Not TipoCampo.Load(Sel) Then
                Exit Sub
            End If

            NCampo.SetAttribute("id", CampoId)
            NCampo.SetAttribute("tipo", aTipoCampo)


            'TIPO

            NCampo.SetAttribute("titulo", Sel.CampoSiExiste("titulo", String.Empty).ToString)
            NCampo.SetAttribute("campo", Sel.CampoSiExiste("campo", String.Empty).ToString.ToUpper)

            NCampo.SetAttribute("visible", Sel.CampoNumSiExiste("visible", 1))
            NCampo.SetAttribute("sololectura", Sel.CampoNumSiExiste("sololectura", 0))
            NCampo.SetAttribute("obligatorio", Sel.CampoNumSiExiste("obligatorio", 0))
            Dim ncol As Integer = Sel.CampoNumSiExiste("ncol", -1)
            Dim pel As Integer = Sel.CampoNumSiExiste("primeroEnlinea", -1)


            ' Width in layout units; the Double quotient is rounded on assignment to Integer, e.g.
            ' 3000 / 15 = 200.
            Dim NColAncho As Integer = Sel.CampoNum("width", 0) / UDsPlan2Pixels

            NCampo.SetAttribute("ancho", NColAncho)


            NCampo.SetAttribute("ayuda", Sel.CampoSiExiste("ayuda", String.Empty).ToString)


            Dim Nlinies As Integer = CInt(TipoCampo.HeightPA / UDsPlan2Pixels)


            NCampo.SetAttribute("alto", Nlinies)


            ' Label position rules, tested in order: below if the label top is at or under the
            ' field bottom; above if the label top plus 10 is above the field top, centred when
            ' the label starts more than 20 layout units right of the field; otherwise left or
            ' right of the field; when none of these hold the label overlaps the box and is
            ' treated as absent.
            Dim PosEtiqueta As cCatalogProcesoCampo.eTipoPosicionEtiqueta = cCatalogProcesoCampo.eTipoPosicionEtiqueta.Superior_Izquierda
            NCampo.SetAttribute("etiqueta", Sel.CampoSiExiste("etiqueta", String.Empty).ToString)

            ' Example: field Y=1500, HeightPA=300, X=1000, Width=2000 with label at Y=1200,
            ' X=1000: 1200 is not at or below 1800, 1210 is above 1500, and the label is offset by
            ' 0, which is not over 300, so the label is Superior_Izquierda.
            If TipoCampo.YLabel >= TipoCampo.Y + TipoCampo.HeightPA Then
                PosEtiqueta = cCatalogProcesoCampo.eTipoPosicionEtiqueta.Inferior_Izquierda
            ElseIf TipoCampo.YLabel + DEFAULT_Umbral < TipoCampo.Y Then
                If (TipoCampo.XLabel - TipoCampo.X) > 20 * UDsPlan2Pixels Then
                    PosEtiqueta = cCatalogProcesoCampo.eTipoPosicionEtiqueta.Centrada
                Else
                    PosEtiqueta = cCatalogProcesoCampo.eTipoPosicionEtiqueta.Superior_Izquierda
                End If
            ElseIf TipoCampo.XLabel < TipoCampo.X Then
                PosEtiqueta = cCatalogProcesoCampo.eTipoPosicionEtiqueta.Lateral_Izquierdo
            ElseIf TipoCampo.XLabel >= TipoCampo.X + TipoCampo.Width Then
                PosEtiqueta = cCatalogProcesoCampo.eTipoPosicionEtiqueta.Lateral_Derecho
            ElseIf Not (TipoCampo.YLabel >= TipoCampo.Y + TipoCampo.HeightPA _
                        Or TipoCampo.YLabel + DEFAULT_Umbral < TipoCampo.Y _
                        Or TipoCampo.XLabel < TipoCampo.X _
                        Or TipoCampo.XLabel >= TipoCampo.X + TipoCampo.Width) Then
                PosEtiqueta = cCatalogProcesoCampo.eTipoPosicionEtiqueta.No_Tiene
            Else
                PosEtiqueta = cCatalogProcesoCampo.eTipoPosicionEtiqueta.Superior_Izquierda
            End If


            ' Replaces the raw "etiqueta" value set above with the computed position enum.
            NCampo.SetAttribute("etiqueta", PosEtiqueta)

            'Generamos las pas de tipo y se generaran campos codigo y titulo
            Dim EsCombo As Boolean = False
            ' EsCombo and aTipoControl come back by reference: the combo flag drives subtype
            ' handling, and the mapped control type becomes "tipomacro".
            AniadirNodoTipoDatos(aTipoCampo, Tipos, EsCombo, aTipoControl, NCampo)


            'tratamiento opcional de subtipos
            Dim AuxSubtipo As String = Sel.CampoSiExiste("subtipo", String.Empty).ToString
            Dim AuxSubtipo1 As String = Sel.CampoSiExiste("subtipo1", String.Empty).ToString

            'tratamiento de subtipos
            TratamientoDeSubtipos(AuxSubtipo, AuxSubtipo1, aTipoCampo, CampoId, EsCombo, NCampo)

            'multilinea;
            If CDbl(aTipoCampo) = 1 Or CDbl(aTipoCampo) = 14 Then
                ' Type 1 becomes multiline only when taller than 30 layout units; type 14 is
                ' always multiline.
                If (CDbl(aTipoCampo) = 1 And NLinies > 30) Or CDbl(aTipoCampo) = 14 Then
                    NCampo.SetAttribute("multilinea", "1")
                Else
                    NCampo.SetAttribute("multilinea", "0")
                End If
            End If

            '-tipo_macro
            NCampo.SetAttribute("tipomacro", aTipoControl)


            If Not pCampos.Contains(CampoId) Then
                pCampos.Add(NCampo, CampoId)
            End If
            ' The tab id starts empty; RelaccionarCampoYTab fills it later from the field-tab link
            ' table.
            Dim CInfo As New cCampoInfo(CampoId, String.Empty, Me, NCampo, TipoCampo, PosEtiqueta, ncol, pel)
            CInfo.IdCampoHijo = Sel.CampoSiExiste("campohijo", String.Empty).ToString.ToUpper

            'Comprobación de ancho entre el campo fisico y su correspondiente label

            If PosEtiqueta = cCatalogProcesoCampo.eTipoPosicionEtiqueta.Lateral_Izquierdo Then

                'Esta etiqueta ensancha el campo al llevar sus dos pares (campo etiqueta) en la misma columna
                CInfo.Width = TipoCampo.X - TipoCampo.XLabel + TipoCampo.Width

            ElseIf PosEtiqueta = cCatalogProcesoCampo.eTipoPosicionEtiqueta.Lateral_Derecho Then
                'Esta etiqueta ensancha el campo al llevar sus dos pares (campo etiqueta) en la misma columna
                CInfo.Width = TipoCampo.XLabel - TipoCampo.X + TipoCampo.Titulo.Length * Char2VBUnits


            ElseIf PosEtiqueta = cCatalogProcesoCampo.eTipoPosicionEtiqueta.Centrada _
            Or PosEtiqueta = cCatalogProcesoCampo.eTipoPosicionEtiqueta.Inferior_Izquierda _
            Or PosEtiqueta = cCatalogProcesoCampo.eTipoPosicionEtiqueta.Superior_Izquierda Then

                ' Labels above, below or centred only widen the field when the estimated title
                ' width exceeds it.
                Dim Auxw As Integer = TipoCampo.Titulo.Length * Char2VBUnits
                If Auxw > CInfo.Width Then
                    CInfo.Width = Auxw
                End If

            End If
            '-----------------
            If Not pCamposInfo.Contains(CampoId) Then
                pCamposInfo.Add(CInfo, CampoId)
            End If


            ' The form extents take the field bottom, label top + 30, field right and estimated
            ' label right; CalcularCienXCien turns them into the form's "ancho" and "alto".
            Dim Bottom As Object = TipoCampo.Y + TipoCampo.HeightPA 'Calculamos el alto y el ancho total del formulario
            Dim aSpaceBetweenLables As Integer = (TipoCampo.YLabel + 30)
            Dim aRigth As Object = TipoCampo.X + TipoCampo.Width
            Dim aRigthEtiqueta As Object = TipoCampo.XLabel + TipoCampo.Titulo.Length * Char2VBUnits

            If AltoEnPosicionesAbsolutas < Bottom Then
                AltoEnPosicionesAbsolutas = CInt(Bottom)
            End If
            If AltoEnPosicionesAbsolutas < aSpaceBetweenLables Then
                AltoEnPosicionesAbsolutas = CInt(aSpaceBetweenLables)
            End If
            If AnchoEnPosicionesAbsolutas < aRigth Then
                AnchoEnPosicionesAbsolutas = CInt(aRigth)
            End If
            If AnchoEnPosicionesAbsolutas < aRigthEtiqueta Then
                AnchoEnPosicionesAbsolutas = CInt(aRigthEtiqueta)
            End If


        Catch ex As Exception
            TrataError(ex, "LoadCampoXRow. (formulario:" & pId & ")", "", False)
        End Try
    End Sub

    ''' <summary>
    ''' For a type id present in Tipos, appends a "tipocampo" node copying the type's settings and
    ''' PAs, marks combos through tipopgs, and replaces idTipoMacro with the control type mapped
    ''' from the id and catalogtipocontrol; unknown or empty ids leave everything unchanged.
    ''' </summary>
    Public Overridable Sub AniadirNodoTipoDatos(ByVal IdTipo As String, Tipos As Collection, ByRef Escombo As Boolean, ByRef idTipoMacro As String, ByRef NodoCampo As XmlElement)

        If Tipos.Contains(IdTipo) And Not cUtilCadena.IsNull(IdTipo) Then
            Dim NodoTipo As XmlElement = pDoc.CreateElement("tipocampo")
            Dim Aux As cDPLAN_AuxTipo = CType(Tipos(IdTipo), cDPLAN_AuxTipo)


            'Recogemos el tipo macro
            If Aux.tipopgs.ToLower.Trim = "combo" Then
                Escombo = True
            End If

            NodoTipo.SetAttribute("id", IdTipo)
            NodoTipo.SetAttribute("nombre", Aux.nombre)
            NodoTipo.SetAttribute("catalogtipocontrol", Aux.catalogtipocontrol)
            NodoTipo.SetAttribute("padre", Aux.padre)

            NodoTipo.SetAttribute("tiposql", Aux.tiposql)
            NodoTipo.SetAttribute("tipopgs", Aux.tipopgs)
            NodoTipo.SetAttribute("vinculada", Aux.vinculada)
            NodoTipo.SetAttribute("nbtabla", Aux.nbtabla)
            NodoTipo.SetAttribute("nbcampoid", Aux.nbcampoid)
            NodoTipo.SetAttribute("nbcampotitulo", Aux.nbcampotitulo)
            NodoTipo.SetAttribute("sqlinit", Aux.sqlinit)
            NodoTipo.SetAttribute("sqlinithijo", Aux.sqlinithijo)
            NodoTipo.SetAttribute("sqlleerregistro", Aux.sqlleerregistro)
            NodoTipo.SetAttribute("tiposcondicion", Aux.tiposcondicion)
            NodoTipo.SetAttribute("formulasqlcamposvista", Aux.formulasqlcamposvista)
            NodoTipo.SetAttribute("sistema", Aux.sistema)
            NodoTipo.SetAttribute("valoresfijos", Aux.valoresfijos)
            NodoTipo.SetAttribute("campoid", Aux.campoid)
            NodoTipo.SetAttribute("campotitulo", Aux.campotitulo)

            NodoCampo.AppendChild(NodoTipo)

            idTipoMacro = CInt(cCatalogFormularioTipoDatos.str2eTipoCampoformulario(IdTipo, Aux.catalogtipocontrol)).ToString

            For Each i As cDPLAN_AuxTipo.cInfoTipoPA In Aux.PAs
                Dim ntpa As XmlElement = pDoc.CreateElement("pa")
                NodoTipo.AppendChild(ntpa)
                ntpa.SetAttribute("padreid", IdTipo)
                ntpa.SetAttribute("nombre", i.nombre)
                ntpa.SetAttribute("valor", i.Valor)
                ntpa.SetAttribute("sql", i.Sql)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Spreads the pipe-separated subtype strings over attributes according to the field type; Val
    ''' of a non-numeric type gives 0, which falls into whichever case matches 0 or the Case Else.
    ''' </summary>
    Public Overridable Sub TratamientoDeSubtipos(ByVal AuxSubtipo As String, ByVal AuxSubtipo1 As String, ByVal IdTipo As String, ByVal IdCampo As String, ByVal EsCombo As Boolean, ByRef NodoCampo As XmlElement)
        Dim AuxSubTipoParts() As String = AuxSubtipo.Split(CChar("|"))
        Dim AuxSubTipoParts1() As String = AuxSubtipo1.Split(CChar("|"))
        Select Case CType(Val(IdTipo), eTipoCampoformulario)

            ' For text types the first subtype part is written as "longitud", and for plain text
            ' only the first part of subtipo1 is written as "password".
            Case eTipoCampoformulario.Texto, eTipoCampoformulario.TextoLargo
                'longitud

                If Not cUtilCadena.IsNull(AuxSubtipo) AndAlso AuxSubTipoParts.Length >= 1 Then
                    Dim valorparte As String = IIf(IsNumeric(AuxSubTipoParts(0)), AuxSubTipoParts(0), "255")
                    NodoCampo.SetAttribute("longitud", AuxSubTipoParts(0))
                End If

                If Not cUtilCadena.IsNull(AuxSubtipo1) And CType(Val(IdTipo), eTipoCampoformulario) = eTipoCampoformulario.Texto Then
                    If AuxSubTipoParts1.Length >= 1 Then
                        NodoCampo.SetAttribute("password", AuxSubTipoParts1(0))
                    End If
                End If

                Exit Select
            Case eTipoCampoformulario.NumericoDecimal

                If Not cUtilCadena.IsNull(AuxSubtipo) AndAlso AuxSubTipoParts.Length >= 1 Then
                    Dim valorparte As String = IIf(IsNumeric(AuxSubTipoParts(0)), AuxSubTipoParts(0), "2")
                    ' The first part is written as "decimales" exactly as stored.
                    NodoCampo.SetAttribute("decimales", AuxSubTipoParts(0))
                End If


                Exit Select
            Case eTipoCampoformulario.SelectorArchivos

                If Not cUtilCadena.IsNull(AuxSubtipo) Then
                    NodoCampo.SetAttribute("subtipo", AuxSubtipo)
                End If


                Exit Select
            ' Embedded-form settings by position: table, edit form, height, width, record limit,
            ' column form and further grid options; e.g. "CLIENTES|editcli|400|600" sets
            ' tabla=CLIENTES, formulario_edicion=editcli, alto_formulario=400,
            ' ancho_formulario=600.
            Case eTipoCampoformulario.Formulario

                If Not cUtilCadena.IsNull(AuxSubtipo) Then
                    If AuxSubTipoParts.Length >= 1 Then
                        NodoCampo.SetAttribute("tabla", AuxSubTipoParts(0).ToUpper)
                    End If
                    If AuxSubTipoParts.Length >= 2 Then
                        Dim formulario_edicion As Object = AuxSubTipoParts(1).ToLower.Trim
                        NodoCampo.SetAttribute("formulario_edicion", formulario_edicion)
                        ' Records the embedded edit form once; CalcularCienXCien on that form then
                        ' sizes its full width to its own content.
                        If Not Me.FormulariosDeEdicionUtilizados.Contains(formulario_edicion) Then
                            Me.FormulariosDeEdicionUtilizados.Add(formulario_edicion, formulario_edicion)
                        End If
                    End If
                    If AuxSubTipoParts.Length >= 3 Then
                        NodoCampo.SetAttribute("alto_formulario", AuxSubTipoParts(2).Trim)
                    End If
                    If AuxSubTipoParts.Length >= 4 Then
                        NodoCampo.SetAttribute("ancho_formulario", AuxSubTipoParts(3).Trim)
                    End If
                    If AuxSubTipoParts.Length >= 5 Then
                        NodoCampo.SetAttribute("limite_registros", AuxSubTipoParts(4).Trim)
                    End If
                    If AuxSubTipoParts.Length >= 6 Then
                        NodoCampo.SetAttribute("formulario_columnas", AuxSubTipoParts(5).Trim.ToLower)
                    End If
                    If AuxSubTipoParts.Length >= 7 Then
                        NodoCampo.SetAttribute("con_bajas", AuxSubTipoParts(6).Trim)
                    End If
                    If AuxSubTipoParts.Length >= 8 Then
                        NodoCampo.SetAttribute("modo_seleccion", AuxSubTipoParts(7).Trim)
                    End If
                    If AuxSubTipoParts.Length >= 9 Then
                        NodoCampo.SetAttribute("contador_de_registros", AuxSubTipoParts(8).Trim)
                    End If
                    If AuxSubTipoParts.Length >= 10 Then
                        NodoCampo.SetAttribute("exportar_a_excel", AuxSubTipoParts(9).Trim)
                    End If
                    If AuxSubTipoParts.Length >= 11 Then
                        NodoCampo.SetAttribute("nivel_de_agrupacion", AuxSubTipoParts(10).Trim)
                    End If
                    If AuxSubTipoParts.Length >= 12 Then
                        NodoCampo.SetAttribute("tamano_de_pagina", AuxSubTipoParts(11).Trim)
                    End If
                    If AuxSubTipoParts.Length >= 13 Then
                        NodoCampo.SetAttribute("modo_visualizar_formulario_emergente", AuxSubTipoParts(12).Trim)
                    End If
                    If AuxSubTipoParts.Length >= 14 Then
                        NodoCampo.SetAttribute("modo_insercion_nuevos_registros", AuxSubTipoParts(13).Trim)
                    End If
                    If AuxSubTipoParts.Length >= 15 Then
                        NodoCampo.SetAttribute("expandir_a_lo_alto", AuxSubTipoParts(14).Trim)
                    End If
                    If AuxSubTipoParts.Length >= 16 Then
                        NodoCampo.SetAttribute("procedimiento_formulario_asincrono", AuxSubTipoParts(15).Trim)
                    End If
                    If AuxSubTipoParts.Length >= 17 Then
                        NodoCampo.SetAttribute("paginar_ver_todos", AuxSubTipoParts(16).Trim)
                    End If
                    If AuxSubTipoParts.Length >= 18 Then
                        NodoCampo.SetAttribute("validar_grid_encambio_de_pagina", AuxSubTipoParts(17).Trim)
                    End If
                End If
                If Not cUtilCadena.IsNull(AuxSubtipo1) Then
                    If AuxSubTipoParts1.Length >= 1 Then
                        NodoCampo.SetAttribute("condicion", AuxSubTipoParts1(0))
                    End If
                    If AuxSubTipoParts1.Length >= 2 Then
                        NodoCampo.SetAttribute("orderby", AuxSubTipoParts1(1))
                    End If
                    If AuxSubTipoParts1.Length >= 3 Then
                        Dim aAccionAlEditar As String = AuxSubTipoParts1(2)
                        ' Include blocks in the edit action script are expanded only when the
                        ' include marker is present.
                        If aAccionAlEditar.Contains(cCalculoScriptEvaluator.INDICADOR_INICIOBLOQUE_INCLUDE) Then
                            aAccionAlEditar = cCalculoScriptEvaluator.SustituirIncludes(aAccionAlEditar, Nothing, MiCom)
                        End If
                        NodoCampo.SetAttribute("accion_al_editar", aAccionAlEditar)
                    End If
                End If

                Exit Select
            Case Else
                'Este tratamiento se realiza tambien para los tipos macro
                'por tanto el select no lleva todos los tipos macro
                If EsCombo And Not cUtilCadena.IsNull(AuxSubtipo) Then
                    'selector abierto
                    If AuxSubTipoParts.Length >= 1 Then
                        AddPA_AUX(NodoCampo, IdCampo, "selector_abierto", AuxSubTipoParts(0))
                    End If

                    'permitir altas
                    If AuxSubTipoParts.Length >= 2 Then
                        AddPA_AUX(NodoCampo, IdCampo, "permitir_altas", AuxSubTipoParts(1))
                    End If
                End If

                Exit Select
        End Select


    End Sub

    ''' <summary>
    ''' An image-type design element (catalogelementodiseno "3") with no stored data becomes a
    ''' container block placed by rectangle; every other design element becomes an "elementodiseno"
    ''' node and a cEDInfo. Both grow the form's absolute extents.
    ''' </summary>
    Public Overridable Sub LoadEdXRow(ByRef Sel As cSelect_, Tipos As Collection)
        Try
            'Se necesita saber el orden, sololectura, editable, obligatorio (para front-end)

            Dim FormularioNBF As String = Sel.Campo("formulario").ToString

            Dim IdEds As String = Sel.Campo("id").ToString
            Dim NCampo As XmlElement = pDoc.CreateElement("elementodiseno")

            Dim _catalogelementodiseno As String = Sel.CampoSiExiste("catalogelementodiseno", String.Empty).ToString
            Dim IdTab As String = Sel.Campo("CatalogFormularioTab").ToString

            Dim aCImp As Boolean = True
            If _catalogelementodiseno = "3" Then
                'TIPO IMAGEN
                aCImp = Sel.CampoIsNull("datos")
            End If


            Dim ncol As Integer = Sel.CampoNumSiExiste("ncol", -1)
            Dim pel As Integer = Sel.CampoNumSiExiste("primeroEnlinea", -1)
            Dim TipoED As New cCatalogFormularioElementoDiseno(MiCom)


            ' Loads position, size, title and CSS class used by cBloqueInfo.Add for container
            ' rectangles and by cEDInfo for layout.
            TipoED.LoadXRow(Sel, pResponsive)


            NCampo.SetAttribute("id", IdEds)
            Dim TituloED As String = Sel.CampoSiExiste("titulo", String.Empty).ToString
            NCampo.SetAttribute("titulo", TituloED)
            NCampo.SetAttribute("catalogelementodiseno", _catalogelementodiseno)


            Dim NColAncho As Integer = Sel.CampoNum("width", 0) / UDsPlan2Pixels
            Dim NLin As Integer = Sel.CampoNum("height", 0) / UDsPlan2Pixels

            NCampo.SetAttribute("ancho", NColAncho)
            NCampo.SetAttribute("alto", NLin)


            'Add de pa de cssclass, msjayuda y msjconfirm
            Dim CSSClass As String = Sel.CampoSiExiste("cssclass", Nothing).ToString
            Dim msjayuda As String = Sel.CampoSiExiste("msjayuda", Nothing).ToString
            Dim msjconfirm As String = Sel.CampoSiExiste("msjconfirm", Nothing).ToString

            ' The CSS class, help and confirmation messages become PA children only when not
            ' empty.
            If Not cUtilCadena.IsNull(CSSClass) Then
                Dim NCampoCSSCLASS As XmlElement = pDoc.CreateElement("pa")
                NCampo.AppendChild(NCampoCSSCLASS)
                NCampoCSSCLASS.SetAttribute("padreid", IdEds)
                NCampoCSSCLASS.SetAttribute("nombre", "cssclass")
                NCampoCSSCLASS.SetAttribute("valor", CSSClass)
            End If

            If Not cUtilCadena.IsNull(msjayuda) Then
                Dim NCampomsjayuda As XmlElement = pDoc.CreateElement("pa")
                NCampo.AppendChild(NCampomsjayuda)
                NCampomsjayuda.SetAttribute("padreid", IdEds)
                NCampomsjayuda.SetAttribute("nombre", "msjayuda")
                NCampomsjayuda.SetAttribute("valor", msjayuda)
            End If

            If Not cUtilCadena.IsNull(msjconfirm) Then
                Dim NCampomsjconfirm As XmlElement = pDoc.CreateElement("pa")
                NCampo.AppendChild(NCampomsjconfirm)
                NCampomsjconfirm.SetAttribute("padreid", IdEds)
                NCampomsjconfirm.SetAttribute("nombre", "msjconfirm")
                NCampomsjconfirm.SetAttribute("valor", msjconfirm)
            End If


            If _catalogelementodiseno = "3" And aCImp Then

                ' Container placement: the generic form block when it exists, otherwise the root
                ' block of the element's tab, otherwise, for an element with no tab, each tab's
                ' root block.
                If pBloqueInfoAutoGeneradoParaElFormulario IsNot Nothing Then
                    pBloqueInfoAutoGeneradoParaElFormulario.Add(IdEds, TipoED, ncol, pel, Nothing)
                ElseIf Me.pEstructuraBloqueInfoXTab.Contains(IdTab) Then
                    CType(Me.pEstructuraBloqueInfoXTab(IdTab), cBloqueInfo).Add(IdEds, TipoED, ncol, pel, Nothing)
                ElseIf cUtilCadena.IsNull(IdTab) Then

                    For Each b As cBloqueInfo In Me.pEstructuraBloqueInfoXTab
                        b.Add(IdEds, TipoED, ncol, pel, Nothing)
                    Next
                End If
            Else


                If _catalogelementodiseno = "3" Then
                    ' Images with data are referenced by a file name built from the element id.
                    NCampo.SetAttribute("src", "ed" & IdEds & ".png")
                End If


                If Not pEds.Contains(IdEds) Then
                    pEds.Add(NCampo, IdEds)
                End If

                Dim EDI As New cEDInfo(IdEds, IdTab, Me, NCampo, TipoED, ncol, pel)
                If Not Me.pEDInfo.Contains(IdEds) Then
                    Me.pEDInfo.Add(EDI, IdEds)
                End If

            End If

            Dim Bottom As Object = TipoED.Top + TipoED.HeightPA 'Calculamos el alto y el ancho total del formulario
            Dim aRigth As Object = TipoED.Left + TipoED.Width

            If AltoEnPosicionesAbsolutas < Bottom Then
                AltoEnPosicionesAbsolutas = CInt(Bottom)
            End If
            If AnchoEnPosicionesAbsolutas < aRigth Then
                AnchoEnPosicionesAbsolutas = CInt(aRigth)
            End If


        Catch ex As Exception
            TrataError(ex, "LoadEdXRow. (formulario:" & pId & ")", "", False)
        End Try
    End Sub

    ''' <summary>
    ''' Appends a PA to a loaded design element; ids not loaded as ordinary design elements,
    ''' including those that became container blocks, are ignored.
    ''' </summary>
    Public Overridable Sub LoadEd_PAXRow(ByVal aIdEd As String, ByRef Sel As cSelect_)
        Try


            If Not Me.pEds.Contains(aIdEd) Then Exit Sub


            Dim NodoPA As XmlElement = pDoc.CreateElement("pa")
            CType(Me.pEds(aIdEd), XmlElement).AppendChild(NodoPA)

            NodoPA.SetAttribute("padreid", aIdEd)
            NodoPA.SetAttribute("nombre", Sel.CampoSiExiste("propiedad", Nothing).ToString.ToLower.Trim)


            NodoPA.SetAttribute("valor", Sel.CampoSiExiste("valor", Nothing).ToString)
            NodoPA.SetAttribute("sql", Sel.CampoSiExiste("sql", Nothing).ToString)


        Catch ex As Exception
            TrataError(ex, "LoadEd_PAXRow (formulario:" & pId & ")", "", False)
        End Try
    End Sub

    ''' <summary>
    ''' Appends a PA to a field node looked up by "form|field"; unknown keys are ignored.
    ''' </summary>
    Public Overridable Sub LoadCampo_PAXRow(ByVal aIdCampo As String, ByRef Sel As cSelect_)
        Try


            If Not Me.pCampos.Contains(aIdCampo) Then Exit Sub


            Dim NodoPA As XmlElement = pDoc.CreateElement("pa")
            CType(Me.pCampos(aIdCampo), XmlElement).AppendChild(NodoPA)
            Dim aNombre As String = Sel.CampoSiExiste("propiedad", Nothing).ToString.ToLower.Trim
            Dim aValor As String = Sel.CampoSiExiste("valor", Nothing).ToString
            Dim aSql As String = Sel.CampoSiExiste("sql", Nothing).ToString
            NodoPA.SetAttribute("padreid", aIdCampo)

            NodoPA.SetAttribute("nombre", aNombre)
            NodoPA.SetAttribute("valor", aValor)
            NodoPA.SetAttribute("sql", aSql)


        Catch ex As Exception
            TrataError(ex, "LoadSolapas_PAXRow (formulario:" & pId & ")", "", False)
        End Try
    End Sub
    ''' <summary>
    ''' Appends a calculation to a design element after expanding include blocks; container-block
    ''' elements are not in pEds and get nothing.
    ''' </summary>
    Public Overridable Sub LoadEd_calculosXRow(ByVal aIdEd As String, ByRef Sel As cSelect_)
        Try


            If Not Me.pEds.Contains(aIdEd) Then Exit Sub


            Dim NodoPA As XmlElement = pDoc.CreateElement("calculo")
            CType(Me.pEds(aIdEd), XmlElement).AppendChild(NodoPA)

            NodoPA.SetAttribute("padreid", aIdEd)
            NodoPA.SetAttribute("tipo", Sel.CampoNumSiExiste("tipo", 0))
            Dim aCalculo As String = Sel.CampoSiExiste("calculo", String.Empty).ToString
            aCalculo = cCalculoScriptEvaluator.SustituirIncludes(aCalculo, Nothing, MiCom)
            NodoPA.SetAttribute("calculo", aCalculo)

        Catch ex As Exception
            TrataError(ex, "LoadEd_calculosXRow. (formulario:" & pId & ")", "", False)
        End Try
    End Sub

    ''' <summary>
    ''' The id is looked up first among tabs and then among the inherited pBloques; a calculation
    ''' for neither is dropped.
    ''' </summary>
    Public Overridable Sub LoadSolapas_calculosXRow(ByVal aIdSolapa As String, ByRef Sel As cSelect_)
        Try

            If Not Me.pSolapas.Contains(aIdSolapa) AndAlso Not Me.pBloques.Contains(aIdSolapa) Then Exit Sub

            Dim NodoCalculo As XmlElement = pDoc.CreateElement("calculo")

            If Me.pSolapas.Contains(aIdSolapa) Then
                CType(Me.pSolapas(aIdSolapa), XmlElement).AppendChild(NodoCalculo)
            Else
                CType(Me.pBloques(aIdSolapa), XmlElement).AppendChild(NodoCalculo)
            End If


            NodoCalculo.SetAttribute("padreid", aIdSolapa)
            NodoCalculo.SetAttribute("tipo", Sel.CampoNumSiExiste("tipo", 0))
            Dim aCalculo As Object = Sel.CampoSiExiste("calculo", String.Empty).ToString
            aCalculo = cCalculoScriptEvaluator.SustituirIncludes(aCalculo, Nothing, MiCom)
            NodoCalculo.SetAttribute("calculo", aCalculo)

        Catch ex As Exception
            TrataError(ex, "LoadSolapas_calculosXRow. (formulario:" & pId & ")", "", False)
        End Try
    End Sub

    ''' <summary>
    ''' Appends a calculo to a field node; for types 0 to 3 it first applies the
    ''' single-numeric-calculation rule, and other types are appended as they come.
    ''' </summary>
    Public Overridable Sub LoadCampos_calculosXRow(ByVal aIdCampo As String, ByRef Sel As cSelect_)
        Try


            If Not Me.pCampos.Contains(aIdCampo) Then Exit Sub
            Dim Tipo As Integer = Sel.CampoNumSiExiste("tipo", 0)

            Dim NCampo As XmlElement = CType(Me.pCampos(aIdCampo), XmlElement)

            ' Calculation types 0 to 3 are merged into a single numeric calculation per field. A
            ' new row competes with any existing numeric (bdtipo 0 to 3) calculo child, while the
            ' field's other calculations stay. The priority is 1, then 3, then 0, then 2. The
            ' winner stays or replaces the loser. On a tie the existing one stays and the new row
            ' is dropped. Rows arrive sorted by form and field, not by type, so this priority
            ' alone decides the winner.
            If "0_1_2_3".Contains(Tipo.ToString) Then
                '******************************************************************
                '******* LOS CAMPOS NUMERICOS NO DEBEN DE TENER MAS DE UN CALCULO**
                '******************************************************************
                For Each i As XmlElement In NCampo.ChildNodes
                    If i.Name = "calculo" Then
                        Dim TipoChild As Integer = _Comunes.cUtilXML.IntAttribute(i, "bdtipo", 0)
                        If Not "0_1_2_3".Contains(TipoChild.ToString) Then Continue For
                        If TipoChild = 1 And Tipo <> 1 Then
                            Exit Sub
                        ElseIf Tipo = 1 And TipoChild <> 1 Then
                            NCampo.RemoveChild(i)
                        ElseIf TipoChild = 3 And Tipo <> 3 Then
                            Exit Sub
                        ElseIf Tipo = 3 And TipoChild <> 3 Then
                            NCampo.RemoveChild(i)
                        ElseIf TipoChild = 0 And Tipo <> 0 Then
                            Exit Sub
                        ElseIf Tipo = 0 And TipoChild <> 0 Then
                            NCampo.RemoveChild(i)
                        Else
                            Exit Sub
                        End If
                    End If
                Next
                'El atributo bdtipo guarda el tipo antiguo para que el motor sepa como formatear mas tarde
                If Tipo <> eTipoCalculo.CalculoNumerico Then
                    Tipo = eTipoCalculo.CalculoNumerico
                End If
            End If


            Dim NodoCalculo As XmlElement = pDoc.CreateElement("calculo")

            NCampo.AppendChild(NodoCalculo)
            NodoCalculo.SetAttribute("padreid", aIdCampo)
            NodoCalculo.SetAttribute("tipo", Tipo)
            'Guardamos el tipo antiguo en un nuevo atributo
            NodoCalculo.SetAttribute("bdtipo", Sel.CampoNumSiExiste("tipo", 0))
            Dim aCalculo = Sel.CampoSiExiste("calculo", String.Empty).ToString
            aCalculo = cCalculoScriptEvaluator.SustituirIncludes(aCalculo, Nothing, MiCom)
            NodoCalculo.SetAttribute("calculo", aCalculo)
            NodoCalculo.SetAttribute("orden", Sel.CampoNumSiExiste("orden", 0))
            NodoCalculo.SetAttribute("asincrono", Sel.CampoNumSiExiste("asincrono", 1))

        Catch ex As Exception
            TrataError(ex, "LoadSolapas_calculosXRow. (formulario:" & pId & ")", "", False)
        End Try
    End Sub

    ''' <summary>
    ''' Links a field to a tab of this form; the first link wins, so later rows for the same field
    ''' are ignored, as are links to tabs this form does not own.
    ''' </summary>
    Public Overridable Sub RelaccionarCampoYTab(aIdCampo As String, aIdTab As String)
        Try


            If Not Me.pCamposInfo.Contains(aIdCampo) Then Exit Sub
            If Not Me.pBloquesXTab.Contains(aIdTab) Then Exit Sub

            Dim CInfo As cCampoInfo = CType(Me.pCamposInfo(aIdCampo), cCampoInfo)


            If cUtilCadena.IsNull(CInfo.IdTab) Then
                CInfo.IdTab = aIdTab
            End If

        Catch ex As Exception
            TrataError(ex, "RelaccionarCampoYTab. (formulario:" & pId & ")", "", False)
        End Try

    End Sub
    ''' <summary>
    ''' Selects catalog data types with id 1000 or more; with a form name, only the types used by
    ''' that form's fields, through an IN subselect on the designer table.
    ''' </summary>
    Public Shared Function TodosLosTiposDeDato(aCom As cComunArea, aNBForm As String) As cSelect_
        Dim Q As cQueryGen = aCom.BaseDatos.NewQueryGenerator
        Q.Table = aCom.DataModel.CATALOGFORMULARIOTIPODATOS
        Q.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond(Q.Table & ".ID >= 1000"))
        Q.WhereCondition.Booleancond = cQueryGen.eBooleanCond._AND

        If cUtilCadena.IsNotNull(aNBForm) Then

            Dim Qa As cQueryGen = Q.NewSubQueryGenerator
            Qa.Distinct = True
            Qa.Table = aCom.DataModel.CATALOGFORMULARIODESIGNER
            Qa.AddColumna(Qa.Table & ".TIPO")
            Qa.WhereCondition.AddCond(New cQueryGen.cCond(Qa.Table & ".NOMBRE", cQueryGen.eTipoCond._Igual, Q.AddParam("PF", aNBForm, cQueryGen.eTipoDato._Varchar)))
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(Q.Table & ".ID", cQueryGen.eTipoCond._EnSQL, New cQueryGen.cExpSubselect(Qa)))
        End If
        Q.DbgTipo = CDebugItem.eTipoCodigo.CriticalPoint
        Q.DbgInfo = "cEsquemaXMLGenerador_Formulario_XML3|TodosLosTiposDeDato"
        Return Q.Build_And_Execute_Select
    End Function
    ''' <summary>
    ''' All type PAs, ordered by TIPOID; the caller attaches them to the types it loaded.
    ''' </summary>
    Public Shared Function TodasLasPADeLTipoDeDatos(aCom As cComunArea) As cSelect_

        Return aCom.BaseDatos.Select_AllRows(aCom.DataModel.CATALOGFORMULARIOTIPODATOS_PA, , "TIPOID", , CDebugItem.eTipoCodigo.CriticalPoint, "cEsquemaXMLGenerador_Formujlario_XML3|TodasLasPaDeLTipoDeDatos")

    End Function

    ''' <summary>
    ''' Tabs joined to their form link, ordered by the form-tab order and then tab id, so each form
    ''' gets its tabs in display order.
    ''' </summary>
    Public Shared Function TodosLosBloquesYTabs(aCom As cComunArea) As cSelect_
        Dim Q As cQueryGen = aCom.BaseDatos.NewQueryGenerator

        Q.Table = aCom.DataModel.CATALOGFORMULARIOTAB
        Q.AliasAs = "T"
        Q.Columnas = cQueryGen._Str2ListOfColumns("T.ID,T.TITULO,T.CSSCLASS,T.TIPO,TAXT.ORDEN,TAXT.CATALOGFORMULARIODESIGNER ")

        Dim J = New cQueryGen.cJoin("TAXT", aCom.DataModel.CATALOGFORMULARIODESIGNERTABLAANEXATAB, cQueryGen.eTipoJoin._IzquierdaOmitiendoDuplicados)
        J.OnCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("TAXT.CATALOGFORMULARIOTAB=T.ID"))
        Q.Joins.Add(J)

        Q.OrderBy = cQueryGen._Str2ListOfColumns("TAXT.ORDEN, T.ID")
        Q.DbgTipo = CDebugItem.eTipoCodigo.CriticalPoint
        Q.DbgInfo = "cEsquemaXMLGenerador_Formulario_XML3|TodosLosBloquesYTabs"

        Return Q.Build_And_Execute_Select
    End Function

    Public Shared Sub CorregirBloquesConError(aCom As cComunArea, aNBform As String)
        Try

        Catch ex As Exception
            aCom.TrataError(ex.Message, "CorregirBloquesConError", "", False)
        End Try

    End Sub

    ''' <summary>
    ''' Appending an existing node moves it, so unassigned fields end up as direct children of the
    ''' form node.
    ''' </summary>
    Public Sub TratamientoDeCamposOcultos()
        For Each X As XmlElement In pCamposSinTabAsignado
            pNodoFormulario.AppendChild(X)
        Next
    End Sub

    ''' <summary>
    ''' Widest content of the form in design units: the generic block's width if present, otherwise
    ''' the largest width over the tab root blocks, or 0 when there are none.
    ''' </summary>
    Public Function MaxWidthXFormulario() As Integer
        If pBloqueInfoAutoGeneradoParaElFormulario IsNot Nothing Then

            MaxWidthXFormulario = pBloqueInfoAutoGeneradoParaElFormulario.Max_Width
        Else

            Dim aRetorno As Integer = 0
            For Each b As Object In Me.pEstructuraBloqueInfoXTab
                Dim aSize As Object = CType(b, cBloqueInfo).Max_Width
                If aSize > aRetorno Then
                    aRetorno = CInt(aSize)
                End If
            Next
            MaxWidthXFormulario = aRetorno
        End If

    End Function
    ''' <summary>
    ''' Sets the form's "ancho", "alto" and "ncol" and may widen CienXCien; ncol is the content
    ''' width as a share of the reference width times MaxNCol, e.g. content 9000 against 18000 with
    ''' 12 columns gives 6.
    ''' </summary>
    Public Overridable Sub CalcularCienXCien(ListaFormularios As Collection)
        'Antes hallemos el formulario mas ancho
        Dim AnchoTotalXX As Integer = MaxWidthXFormulario()
        ' Example: a content width of 19500 with 15 design units per layout unit gives 1300.
        Dim NewMiAnchoEnUnidadesDePlan2 As Integer = CInt(AnchoTotalXX / UDsPlan2Pixels)

        If AnchoEnPosicionesAbsolutas / UDsPlan2Pixels > NewMiAnchoEnUnidadesDePlan2 Then
            NewMiAnchoEnUnidadesDePlan2 = CInt(AnchoEnPosicionesAbsolutas / UDsPlan2Pixels)

        End If

        Me.pNodoFormulario.RemoveAttribute("ancho")
        Me.pNodoFormulario.SetAttribute("ancho", NewMiAnchoEnUnidadesDePlan2)
        Me.pNodoFormulario.RemoveAttribute("alto")
        Me.pNodoFormulario.SetAttribute("alto", CInt(AltoEnPosicionesAbsolutas / UDsPlan2Pixels))


        'Es necesario un ancho que permita que los formularios de paleta 
        'que lo usan quepan aun por poco que sea.

        Dim AnchoTotalXXMaxDeLosFormulariosDePaleta As Object = CienXCien

        For Each fp As cEsquemaXMLGenerador_Formulario_XML3 In ListaFormularios
            ' A form embedded as an edit subform by any form in the list takes its own content
            ' width as full width, so its elements are spread over the whole grid.
            If fp.FormulariosDeEdicionUtilizados.Contains(Nombre) Then
                CienXCien = AnchoTotalXX
                Exit For
            End If
        Next

        If AnchoTotalXX > CienXCien Then
            CienXCien = AnchoTotalXX
        End If

        If AnchoTotalXX > AnchoTotalXXMaxDeLosFormulariosDePaleta Then
            AnchoTotalXXMaxDeLosFormulariosDePaleta = AnchoTotalXX

        End If


        Me.pNodoFormulario.RemoveAttribute("ncol")
        ' Example: if the content is 24000, wider than 18000, the reference grows to 24000 and
        ' ncol is 12; an empty form with width 0 gets ncol 0.
        Dim newncol As Integer = CInt((AnchoTotalXX / (AnchoTotalXXMaxDeLosFormulariosDePaleta / MaxNCol)))
        Me.pNodoFormulario.SetAttribute("ncol", newncol)


    End Sub
    ''' <summary>
    ''' Needs CienXCien already set by CalcularCienXCien; the blocks pass it down so each element
    ''' gets its column count.
    ''' </summary>
    Public Overridable Sub CalcularNColElementos()

        If pBloqueInfoAutoGeneradoParaElFormulario IsNot Nothing Then
            pBloqueInfoAutoGeneradoParaElFormulario.CalcularNCol(CienXCien)
        Else
            For Each b In Me.pEstructuraBloqueInfoXTab
                CType(b, cBloqueInfo).CalcularNCol(CienXCien)
            Next
        End If

    End Sub


    ''' <summary>
    ''' Distributes fields and design elements into the block trees, then writes the ordered XML;
    ''' fields without a tab are collected for TratamientoDeCamposOcultos.
    ''' </summary>
    Public Overridable Sub AsignarElementosABloques2()
        Try
            Me.pCamposSinTabAsignado = New Collection

            If pBloqueInfoAutoGeneradoParaElFormulario IsNot Nothing Then

                ' Generic-block path: the form has no tabs, so every field and design element is
                ' offered to the single block.
                For Each c As cCampoInfo In pCamposInfo
                    pBloqueInfoAutoGeneradoParaElFormulario.AddCampo(c.Id, c, CType(pCampos(c.Id), XmlElement), Nothing)
                Next
                For Each ed As cEDInfo In Me.pEDInfo
                    Dim aIdEd As String = ed.Id
                    pBloqueInfoAutoGeneradoParaElFormulario.AddED(aIdEd, ed, CType(pEds(aIdEd), XmlElement), Nothing)
                Next
                pBloqueInfoAutoGeneradoParaElFormulario.GenerarNodosXML()
            Else


                'Recorremos el arbol en anchura

                For Each B As cBloqueInfo In Me.pEstructuraBloqueInfoXTab

                    Dim aIDTab As String = B.IdTab

                    '--CAMPOS:
                    For Each C As cCampoInfo In Me.pCamposInfo
                        'tratamiento de cada campo                        
                        If C.IdTab = B.IdTab Then
                            B.AddCampo(C.Id, C, CType(pCampos(C.Id), XmlElement), Nothing)
                        End If

                    Next


                    '--ELEMENTOS DE DISENO :
                    For Each ED As cEDInfo In Me.pEDInfo

                        ' A design element with no tab id is offered to each tab's tree in turn.
                        If ED.IdTab = B.IdTab Or cUtilCadena.IsNull(ED.IdTab) Then

                            B.AddED(ED.Id, ED, CType(Me.pEds(ED.Id), XmlElement), Nothing)

                        End If


                    Next

                    ' Each tab's XML is generated right after its elements are added, before the
                    ' next tab is processed.
                    B.GenerarNodosXML()


                Next

                For Each c As cCampoInfo In Me.pCamposInfo
                    'tratamiento de cada campo
                    If c.CampoHijo Is Nothing AndAlso cUtilCadena.IsNull(c.IdTab) Then
                        pCamposSinTabAsignado.Add(c.NodoBloque, c.Id)
                    End If
                Next
            End If
        Catch ex As Exception
            TrataError(ex, "AsignarElementosABloques2 (formulario:" & pId & ")", "", False)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Loads one catalog data type row for the shared generator, upper-casing table and column
    ''' names and using empty or zero values for absent columns.
    ''' </summary>
    Public Class cDPLAN_AuxTipo_XML3
        Inherits cEsquemaXMLGenerador_Formulario.cDPLAN_AuxTipo
        Public Overloads Overrides Function LoadXRow(ByRef Sel As cSelect_) As Boolean
            id = Sel.Campo("id").ToString
            nombre = Sel.CampoSiExiste("nombre", String.Empty).ToString
            catalogtipocontrol = Sel.CampoSiExiste("catalogtipocontrol", String.Empty).ToString
            tiposql = Sel.CampoSiExiste("tiposql", String.Empty).ToString
            tipopgs = Sel.CampoSiExiste("tipopgs", String.Empty).ToString
            vinculada = Sel.CampoNumSiExiste("vinculada", 0)
            nbtabla = Sel.CampoSiExiste("nbtabla", String.Empty).ToString.ToUpper
            nbcampoid = Sel.CampoSiExiste("nbcampoid", String.Empty).ToString.ToUpper
            nbcampotitulo = Sel.CampoSiExiste("nbcampotitulo", String.Empty).ToString.ToUpper
            sqlinit = Sel.CampoSiExiste("sqlinit", String.Empty).ToString
            sqlinithijo = Sel.CampoSiExiste("sqlinithijo", String.Empty).ToString
            sqlleerregistro = Sel.CampoSiExiste("sqlleerregistro", String.Empty).ToString
            tiposcondicion = Sel.CampoSiExiste("tiposcondicion", String.Empty).ToString
            formulasqlcamposvista = Sel.CampoNumSiExiste("formulasqlcamposvista", String.Empty)
            sistema = Sel.CampoNumSiExiste("sistema", Nothing)
            valoresfijos = Sel.CampoNumSiExiste("valoresfijos", 0)

            Return True

        End Function
    End Class

    ''' <summary>
    ''' Common layout record for fields, design elements and blocks: absolute rectangle in design
    ''' units, grid ncol, first-in-line flag and the XML node that receives those values.
    ''' </summary>
    Public Class cElementInfo
        Public _NombreAux As String = String.Empty
        Public PrimeroenLinea As Boolean = True
        Public ncol As Integer = DEFAULT_MaxNCol
        Public Top As Integer = 0
        Public Left As Integer = 0
        Public Width As Integer = 0
        Public Height As Integer = 0
        ''' <summary>
        ''' True only when a real rectangle is known; without one, blocks accept any element and
        ''' CalcularNCol returns MaxNCol without changing the node.
        ''' </summary>
        Public DimensionadoRespectoAObjeto As Boolean = False
        Public MantenerNcol As Boolean = False
        Public MantenerPrimeroEnLinea As Boolean = False

        Public IdTab As String = String.Empty
        Public Id As String = String.Empty

        Public BloquePadre As cBloqueInfo = Nothing
        Public NodoBloque As XmlElement = Nothing
        Protected pGDoc As cEsquemaXMLGenerador_Formulario_XML3 = Nothing
        Public Sub New(
                    ByVal aId As String,
                    ByVal aIdTab As String,
                    ByVal aGDoc As cEsquemaXMLGenerador_Formulario_XML3,
                    ByVal aNcol As Integer,
                    ByVal aPrimeroenlinea As Integer)
            pGDoc = aGDoc
            IdTab = aIdTab

            Id = aId

            ' A negative ncol or first-in-line means "not fixed"; a fixed ncol is kept by
            ' CalcularNCol, and any nonzero first-in-line value counts as True.
            If aNcol >= 0 Then
                MantenerNcol = True
                ncol = aNcol
            End If
            If aPrimeroenlinea >= 0 Then
                MantenerPrimeroEnLinea = True
                PrimeroenLinea = CBool(IIf(aPrimeroenlinea = 0, False, True))
            End If

        End Sub

        ''' <summary>
        ''' The parent block's id once the element is placed, otherwise its tab id.
        ''' </summary>
        Public Overridable ReadOnly Property IdBloqueOTabContenedor As String
            Get
                If Me.BloquePadre IsNot Nothing Then
                    Return Me.BloquePadre.Id
                Else
                    Return Me.IdTab
                End If
            End Get
        End Property

        ''' <summary>
        ''' Layout parameters are read live from the owning generator, so changes made there apply
        ''' to every element.
        ''' </summary>
        Protected ReadOnly Property UDsPlan2Pixels As Integer
            Get
                Return pGDoc.UDsPlan2Pixels
            End Get
        End Property
        Protected ReadOnly Property Char2VBUnits As Integer
            Get
                Return pGDoc.Char2VBUnits
            End Get
        End Property
        Protected ReadOnly Property Umbral As Integer
            Get
                Return pGDoc.Umbral
            End Get
        End Property
        Protected ReadOnly Property Umbral_MismaFila As Integer
            Get
                Return pGDoc.Umbral_MismaFila

            End Get
        End Property
        Protected ReadOnly Property MaxNCol As Integer
            Get
                Return pGDoc.MaxNCol
            End Get
        End Property
        Protected ReadOnly Property pDoc As XmlDocument
            Get
                Return pGDoc.pDoc
            End Get
        End Property


        ''' <summary>
        ''' Reads and writes the "orden" attribute of the element's node, so the node must be set
        ''' before use.
        ''' </summary>
        Public Property Orden As Integer
            Set(value As Integer)
                Me.NodoBloque.RemoveAttribute("orden")
                Me.NodoBloque.SetAttribute("orden", value)
            End Set
            Get
                Return cUtilXML.IntAttribute(Me.NodoBloque, "orden")
            End Get
        End Property

        ''' <summary>
        ''' Rounds the width reference up to the next multiple of Umbral and sets ncol to Width
        ''' divided by one column's share; e.g. 18000 with Umbral 150 becomes 18150, and Width 3000
        ''' gives 3000 / 1512.5 = 1.98, stored as 2.
        ''' </summary>
        Public Overridable Function CalcularNCol(CienXCien As Integer) As Integer
            If Me.DimensionadoRespectoAObjeto Then
                ' An exact multiple still grows by a full Umbral, because the Mod result is 0.
                CienXCien += Umbral - (CienXCien Mod Umbral)
                If Not MantenerNcol Then
                    ' cambiamos la formula 21/04/2013
                    ncol = (Width / (CienXCien / MaxNCol))

                    ' Very narrow elements still take at least one column.
                    If ncol <= 0 Then ncol = 1
                End If
                Me.NodoBloque.RemoveAttribute("ncol")
                Me.NodoBloque.SetAttribute("ncol", ncol)
                Return ncol
            Else
                Return MaxNCol
            End If

        End Function


    End Class

    ''' <summary>
    ''' Field record that also keeps the label (Lb) and control (Cp) geometry, so each part can get
    ''' its own column count.
    ''' </summary>
    Public Class cCampoInfo
        Inherits cElementInfo

        Public LbTop As Integer = 0
        Public LbLeft As Integer = 0
        Public LbWidth As Integer = 0
        Public LbNcol As Integer = 1

        Public CpLeft As Integer = 0
        Public CpWidth As Integer = 0
        Public CpNcol As Integer = 1
        Public IdCampoHijo As String = String.Empty
        Public CampoHijo As cCampoInfo = Nothing
        Public CampoPadre As cCampoInfo = Nothing


        Public PosEtiqueta As cCatalogProcesoCampo.eTipoPosicionEtiqueta

        Public Sub New(
                    ByVal aId As String,
                    ByVal aIdTab As String,
                    ByVal aGDoc As cEsquemaXMLGenerador_Formulario_XML3,
                    ByVal aNodo As XmlElement,
                    ByVal aCampo As cCatalogProcesoCampo,
                    ByVal aPosEtiqueta As cCatalogProcesoCampo.eTipoPosicionEtiqueta,
                    ByVal aNcol As Integer,
                    ByVal aPrimeroEnLinea As Integer)
            MyBase.New(aId, aIdTab, aGDoc, aNcol, aPrimeroEnLinea)


            ' Without catalog field data the record has no rectangle and is treated as unsized.
            If aCampo IsNot Nothing Then
                PosEtiqueta = aPosEtiqueta
                Me.Top = aCampo.Y
                Me.Left = aCampo.X
                Me.Width = aCampo.Width
                Me.Height = aCampo.Height

                Me.CpLeft = aCampo.X
                Me.CpWidth = aCampo.Width

                Me.DimensionadoRespectoAObjeto = True

                Me._NombreAux = aCampo.Nombre

                Me.LbTop = aCampo.YLabel
                Me.LbLeft = aCampo.XLabel
                Me.LbWidth = aCampo.WidthLabel

            Else
                Me.DimensionadoRespectoAObjeto = False

            End If

            Me.NodoBloque = aNodo
        End Sub
        ''' <summary>
        ''' Runs the base calculation, which writes the node's ncol, then splits the same reference
        ''' between label and control; e.g. with 18150 and 12 columns, LbWidth 1500 gives 1 and
        ''' CpWidth 3000 gives 2.
        ''' </summary>
        Public Overrides Function CalcularNCol(CienXCien As Integer) As Integer

            Dim aRetorno As Integer = MyBase.CalcularNCol(CienXCien)
            If Me.DimensionadoRespectoAObjeto Then
                ' The parameter is ByVal, so the base's rounding did not carry over and is
                ' repeated here.
                CienXCien += Umbral - (CienXCien Mod Umbral)

                LbNcol = (LbWidth / (CienXCien / MaxNCol))
                CpNcol = (CpWidth / (CienXCien / MaxNCol))
                If LbNcol <= 0 Then LbNcol = 1
                If CpNcol <= 0 Then CpNcol = 1
            Else
                Return MaxNCol
            End If


            Return Me.ncol

        End Function

    End Class

    ''' <summary>
    ''' Design element record; its rectangle comes from the catalog element and its height from
    ''' HeightPA.
    ''' </summary>
    Public Class cEDInfo
        Inherits cElementInfo

        Public Sub New(
                   ByVal aId As String,
                     ByVal aIdTab As String,
                    ByVal aGDoc As cEsquemaXMLGenerador_Formulario_XML3,
                    ByVal aNodo As XmlElement,
                    ByVal aED As cCatalogFormularioElementoDiseno,
                    ByVal aNcol As Integer,
                    ByVal aPrimeroEnLinea As Integer)
            MyBase.New(aId, aIdTab, aGDoc, aNcol, aPrimeroEnLinea)


            If aED IsNot Nothing Then
                Me.Top = aED.Top
                Me.Left = aED.Left
                Me.Width = aED.Width
                Me.Height = aED.HeightPA

                Me._NombreAux = "ED:" & aED.Id & "-" & aED.Titulo & "-" & aED.TipoElementoDiseno.ToString


                ' Text elements are widened to their estimated title width, e.g. 10 characters *
                ' 75 = 750.
                If aED.TipoElementoDiseno = cCatalogFormularioElementoDiseno.eTipoElementoDiseno.Texto Then
                    Dim auxW As Integer = aED.Titulo.Length * Char2VBUnits
                    If Width < auxW Then
                        Width = auxW
                    End If
                End If
                Me.DimensionadoRespectoAObjeto = True
            Else
                Me.DimensionadoRespectoAObjeto = False

            End If

            Me.NodoBloque = aNodo
        End Sub

    End Class

    ''' <summary>
    ''' Layout block: a node in a tree of nested blocks whose children are kept in reading order; it
    ''' is bounded by a rectangle when built from a container design element and unbounded for tab
    ''' roots, the generic block and row blocks.
    ''' </summary>
    Public Class cBloqueInfo
        Inherits cEDInfo
        ''' <summary>
        ''' Nested container and row blocks; they are also in pElementosOrdenados, so they are both
        ''' searched and laid out.
        ''' </summary>
        Public BloquesHijos As New List(Of cBloqueInfo)
        ''' <summary>
        ''' Children sorted top to bottom, then left to right, by AddElementoYOrdenar;
        ''' GenerarNodosXML numbers them in this order.
        ''' </summary>
        Protected pElementosOrdenados As New Collection
        Public ContadorDeLineas As Integer = 0 'Rectangulos (lineas)

        Public Sub New(ByVal aId As String, ByVal aIdTab As String, ByVal aGDoc As cEsquemaXMLGenerador_Formulario_XML3, ByVal aNodo As XmlElement, ByVal aEDLogo As cCatalogFormularioElementoDiseno, ByVal aNcol As Integer, ByVal aPrimeroEnLinea As Integer)
            MyBase.New(aId, aIdTab, aGDoc, aNodo, aEDLogo, aNcol, aPrimeroEnLinea)
            Me._NombreAux = IIf(cUtilCadena.IsNull(aIdTab), "Tab:" & aIdTab, "Autogenerado")
        End Sub
        ''' <summary>
        ''' Children are measured against this block's own width when it has a rectangle, otherwise
        ''' against the caller's full width; the block's own ncol is computed last.
        ''' </summary>
        Public Overrides Function CalcularNCol(aCienXCien As Integer) As Integer

            For Each B As cElementInfo In Me.pElementosOrdenados
                B.CalcularNCol(IIf(Me.DimensionadoRespectoAObjeto, Me.Width, aCienXCien))
            Next

            Return MyBase.CalcularNCol(aCienXCien)
        End Function

        ''' <summary>
        ''' Places a new container block: it tries each child block first and otherwise creates a
        ''' "BL"+id block here; a bounded block accepts it only when the new rectangle lies strictly
        ''' inside, and unbounded blocks accept any.
        ''' </summary>
        Public Function Add(aId As String, aNewEDLogo As cCatalogFormularioElementoDiseno, ByVal aNcol As Integer, ByVal aPrimeroEnLinea As Integer, controlRecursividad As List(Of String)) As Boolean
            ' The visited list stops the search from entering the same block twice if the tree
            ' ever forms a cycle.
            If controlRecursividad Is Nothing Then controlRecursividad = New List(Of String)

            If controlRecursividad.Contains(Me.Id) Then
                Return False 'No hemos podido añadirlo a ningun sitio sin generar un bucle
            End If

            ' A block whose id equals the id reported by IdBloqueOTabContenedor refuses the new
            ' block.
            If Me.Id = Me.IdBloqueOTabContenedor Then Return False
            controlRecursividad.Add(Me.Id)

            If Me.DimensionadoRespectoAObjeto Then

                If Me.Top <= aNewEDLogo.Top And Me.Left <= aNewEDLogo.Left _
                And Me.Top + Me.Height > aNewEDLogo.Top + aNewEDLogo.HeightPA _
                And Me.Left + Me.Width > aNewEDLogo.Left + aNewEDLogo.Width Then
                    'Buscamos si debe ser insertado en un bloque hijo
                    'o en este actual

                    For Each BH As cBloqueInfo In Me.BloquesHijos
                        If BH.Add(aId, aNewEDLogo, aNcol, aPrimeroEnLinea, controlRecursividad) Then
                            Return True
                        End If
                    Next

                    'Si llegamos aqui es porque no habia ningun bloque hijo capaz de albergar el nuevo elemento
                    Dim Bid As String = "BL" & aId

                    Dim NodoBloque As XmlElement = MyBase.pDoc.CreateElement("bloque")
                    NodoBloque.SetAttribute("id", Bid)

                    If Not cUtilCadena.IsNull(aNewEDLogo.CssClass_Propiedad) Then NodoBloque.SetAttribute("cssclass", aNewEDLogo.CssClass_Propiedad)

                    Dim B As New cBloqueInfo(Bid, Me.IdTab, Me.pGDoc, NodoBloque, aNewEDLogo, aNcol, aPrimeroEnLinea)
                    B.BloquePadre = Me
                    Me.BloquesHijos.Add(B)
                    Me.AddElementoYOrdenar(B)

                    Return True


                Else
                    Return False 'El rectangulo propuesto no cabe en este bloque
                End If
            Else

                'Si no podemos controlar que esta 
                'o no dentro sobre un rectangulo definido 

                'Probamos en los bloques hijos
                For Each BH As cBloqueInfo In Me.BloquesHijos
                    If BH.Add(aId, aNewEDLogo, aNcol, aPrimeroEnLinea, controlRecursividad) Then
                        Return True
                    End If
                Next

                'si llegamos aqui es porque no hemos encontrado ningun bloque hijo
                Dim Bid As String = "BL" & aId

                Dim NodoBloque As XmlElement = MyBase.pDoc.CreateElement("bloque")
                NodoBloque.SetAttribute("id", Bid)

                If Not cUtilCadena.IsNull(aNewEDLogo.CssClass_Propiedad) Then NodoBloque.SetAttribute("cssclass", aNewEDLogo.CssClass_Propiedad)
                Dim B As New cBloqueInfo(Bid, Me.IdTab, Me.pGDoc, NodoBloque, aNewEDLogo, aNcol, aPrimeroEnLinea)
                B.BloquePadre = Me
                Me.BloquesHijos.Add(B)

                Me.AddElementoYOrdenar(B)
                Return True

            End If


        End Function
        ''' <summary>
        ''' Puts a field into the deepest block that accepts it, trying child blocks first; a
        ''' bounded block checks only that the field's top-left corner falls inside it, and an
        ''' unbounded block accepts any field. Returns False when an exception is caught.
        ''' </summary>
        Public Overridable Function AddCampo(aIdCampo As String, aCampo As cCampoInfo, ByVal aNodo As XmlElement, controlRecursividad As List(Of String)) As Boolean
            Try

                If controlRecursividad Is Nothing Then controlRecursividad = New List(Of String)

                If controlRecursividad.Contains(Me.Id) Then
                    Return False 'No hemos podido añadirlo a ningun sitio sin generar un bucle
                End If

                controlRecursividad.Add(Me.Id)

                For Each BH As cBloqueInfo In Me.BloquesHijos
                    If BH.AddCampo(aIdCampo, aCampo, aNodo, controlRecursividad) Then
                        Return True
                    End If
                Next

                If Me.DimensionadoRespectoAObjeto Then

                    If Me.Top <= aCampo.Top And Me.Left <= aCampo.Left _
                    And Me.Top + Me.Height > aCampo.Top _
                    And Me.Left + Me.Width > aCampo.Left Then

                        'Si llegamos aqui es porque no hay bloques hijos que lo alberguen
                        AddElementoYOrdenar(aCampo)

                        Return True


                    Else
                        Return False 'El rectangulo propuesto no cabe en este bloque
                    End If
                Else
                    AddElementoYOrdenar(aCampo)

                    Return True
                End If

            Catch ex As Exception
                cClaseBase.TrataErrorSTATIC(ex, "cBloqueInfo (id:" & Me.Id & ")", False)
            End Try
            Return False
        End Function



        ''' <summary>
        ''' Same placement rule as AddCampo for design elements: children first, top-left corner
        ''' inside for bounded blocks, anything for unbounded ones.
        ''' </summary>
        Public Overridable Function AddED(ByVal aIdEd As String, aEd As cEDInfo, ByVal aNodo As XmlElement, controlRecursividad As List(Of String)) As Boolean

            If controlRecursividad Is Nothing Then controlRecursividad = New List(Of String)

            If controlRecursividad.Contains(Me.Id) Then
                Return False 'No hemos podido añadirlo a ningun sitio sin generar un bucle
            End If

            controlRecursividad.Add(Me.Id)


            For Each BH As cBloqueInfo In Me.BloquesHijos
                If BH.AddED(aIdEd, aEd, aNodo, controlRecursividad) Then
                    Return True
                End If
            Next


            If Me.DimensionadoRespectoAObjeto Then
                If Me.Top <= aEd.Top And Me.Left <= aEd.Left _
                    And Me.Top + Me.Height > aEd.Top _
                    And Me.Left + Me.Width > aEd.Left Then

                    AddElementoYOrdenar(aEd)

                    Return True
                Else
                    Return False
                End If

            Else

                AddElementoYOrdenar(aEd)
                Return True
            End If

        End Function

        ''' <summary>
        ''' Inserts an element before the first sorted element it precedes: clearly higher, or in
        ''' the same row band and further left; otherwise it goes last. Positions are compared in
        ''' layout units with a band of Umbral_MismaFila / UDsPlan2Pixels.
        ''' </summary>
        Public Overridable Sub AddElementoYOrdenar(ByVal B As cElementInfo)
            Dim Orden As Integer = 0

            For Each eOrdenado As cElementInfo In pElementosOrdenados
                ' Orden is the 1-based position of eOrdenado, which is what Collection.Add expects
                ' for its Before argument.
                Orden += 1

                ' Example with UDsPlan2Pixels 15 and a band of 5: against an element at Top 1500
                ' (100) and Left 3000 (200), a new Top 1200 (80) is before it; Top 1560 (104) with
                ' Left 1500 (100) is in the band and further left, so it is also placed before.
                If CInt(B.Top / UDsPlan2Pixels) < CInt(eOrdenado.Top / UDsPlan2Pixels) - Umbral_MismaFila / (UDsPlan2Pixels) Then
                    pElementosOrdenados.Add(B, , Orden)
                    Return
                ElseIf CInt(B.Top / UDsPlan2Pixels) >= CInt(eOrdenado.Top / UDsPlan2Pixels) - Umbral_MismaFila / (UDsPlan2Pixels) And CInt(B.Top / UDsPlan2Pixels) <= CInt(eOrdenado.Top / UDsPlan2Pixels) + Umbral_MismaFila / (UDsPlan2Pixels) AndAlso CInt(B.Left / UDsPlan2Pixels) < CInt(eOrdenado.Left / UDsPlan2Pixels) Then
                    pElementosOrdenados.Add(B, , Orden)
                    Return
                End If

            Next

            pElementosOrdenados.Add(B)

        End Sub

        Public Overridable Sub GenerarNodosXML()
            ' Must run first, since it can regroup the children into row blocks before they are
            ' numbered and appended.
            Poner_PrimeroEnLinea()

            Dim Orden As Integer = 1
            Dim B As cElementInfo

            ' Appending moves each child's node under this block in sorted order and sets a
            ' 1-based "orden"; child blocks then do the same for their own children.
            For Each B In pElementosOrdenados
                B.Orden = Orden
                Orden += 1
                Me.NodoBloque.AppendChild(B.NodoBloque)

            Next
            For Each bh In Me.BloquesHijos
                bh.GenerarNodosXML()
            Next


        End Sub


        ''' <summary>
        ''' Smallest Left among the children; no children or a result of zero or less gives 0.
        ''' </summary>
        Public ReadOnly Property Min_Left As Integer
            Get
                Dim aRetorno As Integer = -1

                For Each B As cElementInfo In pElementosOrdenados
                    If B.Left < aRetorno Or aRetorno < 0 Then
                        aRetorno = B.Left
                    End If
                Next

                aRetorno = IIf(aRetorno > 0, aRetorno, 0)
                Return aRetorno
            End Get
        End Property
        ''' <summary>
        ''' Furthest right edge of the content plus Umbral, including nested blocks recursively;
        ''' e.g. Left 1000 and Width 3000 with Umbral 150 gives 4150.
        ''' </summary>
        Public ReadOnly Property Max_Width As Integer
            Get
                Dim aRetorno As Integer = 0
                Dim aAnchoBloquehijo As Object

                For Each B As cElementInfo In pElementosOrdenados
                    aAnchoBloquehijo = B.Left + B.Width + Umbral
                    If aAnchoBloquehijo > aRetorno Then
                        aRetorno = CInt(aAnchoBloquehijo)
                    End If
                    If TypeOf B Is cBloqueInfo Then
                        aAnchoBloquehijo = CType(B, cBloqueInfo).Max_Width
                        If aAnchoBloquehijo > aRetorno Then
                            aRetorno = CInt(aAnchoBloquehijo)
                        End If
                    End If

                Next
                Return aRetorno - 0
            End Get
        End Property

        ''' <summary>
        ''' Marks as first in line each child whose Left is within Umbral of the leftmost child,
        ''' e.g. Min_Left 300 and Umbral 150 accept Left up to 450; the first child is marked even
        ''' if it is further right. With more than one line, each line is moved into its own "BR"
        ''' row block spanning MaxNCol columns.
        ''' </summary>
        Public Overridable Sub Poner_PrimeroEnLinea()
            Dim MinL As Object = CInt(Min_Left + Umbral)
            ContadorDeLineas = 0

            Dim esElPrimero As Boolean = True


            Dim aElementosOrdenadosPrincipalesComoNueveto As New Collection
            Dim BloquesHijos_Aux As New Collection 'Para reorganizar los elementos de la lista de subbloques
            For Each B As cElementInfo In pElementosOrdenados

                ' The snapshot keeps the sorted order while pElementosOrdenados and BloquesHijos
                ' are cleared and rebuilt below.
                aElementosOrdenadosPrincipalesComoNueveto.Add(B, B.Id)
                B.NodoBloque.RemoveAttribute("primeroenlinea")
                Dim NCOl As Integer = B.ncol

                'Calculamos si es primero en linea
                If B.Left <= MinL Then
                    B.PrimeroenLinea = True
                    B.NodoBloque.SetAttribute("primeroenlinea", 1)
                    ContadorDeLineas += 1
                Else
                    B.PrimeroenLinea = False
                    B.NodoBloque.SetAttribute("primeroenlinea", 0)
                End If
                If esElPrimero And ContadorDeLineas = 0 Then
                    B.PrimeroenLinea = True
                    B.NodoBloque.SetAttribute("primeroenlinea", 1)
                    ContadorDeLineas += 1
                End If

                esElPrimero = False

                If TypeOf B Is cBloqueInfo Then
                    BloquesHijos_Aux.Add(B, B.Id)
                End If


            Next

            'Si hubiera mas de una linea fragmentamos en bloques
            Dim BPelOberver As cBloqueInfo = Nothing
            If ContadorDeLineas > 1 Then

                'Creamos un bloque de primero en linea por cada linea
                'y movemos a el los elementos de esa linea

                pElementosOrdenados.Clear()
                BloquesHijos.Clear()
                Dim OrdenPel As Integer = 1
                Dim OrdenElem As Integer = 1
                For Each B As cElementInfo In aElementosOrdenadosPrincipalesComoNueveto
                    ' A marked child opens a new row block; BPelOberver being Nothing makes the
                    ' very first child open one too.
                    If cUtilXML.BoolAttribute(B.NodoBloque, "primeroenlinea") Or BPelOberver Is Nothing Then
                        Dim BidPel As String = "BR" & pGDoc.pNewId()

                        Dim aNodoPel As XmlElement = pDoc.CreateElement("bloque")
                        aNodoPel.SetAttribute("id", BidPel)

                        BPelOberver = New cBloqueInfo(BidPel, Me.IdTab, Me.pGDoc, aNodoPel, Nothing, MaxNCol, 0)
                        BPelOberver.Orden = OrdenPel
                        BPelOberver.PrimeroenLinea = True
                        BPelOberver.ncol = MaxNCol
                        BPelOberver.NodoBloque.SetAttribute("primeroenlinea", 1)
                        BPelOberver.NodoBloque.SetAttribute("ncol", MaxNCol.ToString)

                        OrdenPel += 1
                        BPelOberver.BloquePadre = Me


                        Me.BloquesHijos.Add(BPelOberver)
                        Me.pElementosOrdenados.Add(BPelOberver, BPelOberver.Id)
                        OrdenElem = 1

                    End If
                    ' Children are reparented into the row block; container blocks among them also
                    ' become the row block's child blocks so later searches still reach them.
                    B.BloquePadre = BPelOberver
                    BPelOberver.pElementosOrdenados.Add(B, B.Id)
                    If TypeOf B Is cBloqueInfo Then

                        BPelOberver.BloquesHijos.Add(B)
                    End If
                    B.Orden = OrdenElem
                    OrdenElem += 1
                Next

            End If

        End Sub
        ''' <summary>
        ''' Follows BloquePadre up to the root block and returns its Id; a block without a parent
        ''' returns its own Id, and a cycle returns an empty string.
        ''' </summary>
        Default Public ReadOnly Property ID_DelPrimerElemento(controlrecursividad As List(Of String)) As String
            Get

                If Me.BloquePadre Is Nothing Then
                    Return Me.Id
                End If
                If controlrecursividad Is Nothing Then controlrecursividad = New List(Of String)
                If controlrecursividad.Contains(Me.Id) Then

                    Return String.Empty
                End If
                controlrecursividad.Add(Me.Id)

                Return Me.BloquePadre(controlrecursividad)
            End Get
        End Property
    End Class
End Class
