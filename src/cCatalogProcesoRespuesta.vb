Imports System.Collections.Generic
Imports System.Linq
Imports System.Web
Imports _Comunes
Imports System.Collections
Imports _Evaluator
<Serializable()> _
Partial Public Class cCatalogProcesoRespuesta
    Inherits cClaseBaseConCCom


    ''' <summary>
    ''' Identificador
    ''' </summary>
    ''' <remarks></remarks>
    Protected pId As String

    ''' <summary>
    ''' Texto de la respuesta
    ''' </summary>
    ''' <remarks></remarks>
    Public Texto As String

    ''' <summary>
    ''' ¿El comentario es obligatorio?
    ''' </summary>
    ''' <remarks></remarks>
    Public ComentarioObligatorio As Boolean

    ''' <summary>
    ''' Fase Origen que genera la respuesta
    ''' </summary>
    ''' <remarks></remarks>
    Protected pCatalogFaseOrigenId As String

    ''' <summary>
    ''' Fase Destino que provoca dicha respuesta
    ''' </summary>
    ''' <remarks></remarks>
    Protected pCatalogFaseDestinoId As String


    ''' <summary>
    ''' Indica el Peso Requerido que se ha de alcanzar para poder permitir el avance de fase.<br></br>
    ''' 0=SIN REQUISITO de PESO<br></br>
    ''' N=CUALQUIER NUMERO diferente de 0=NECESARIO alcanzar dicha SUMA para avanzar.)
    ''' </summary>
    ''' <remarks></remarks>
    Public PesoReq As Integer


    ''' <summary>
    ''' Modo de Avance de la respuesta
    ''' 0=Por Peso de la Respuesta ( La propia repuesta otrogará al contrato el peso indicado cuando queda marcada)
    ''' 1=Por la suma de peso de cada uno de los controles de pantalla(Esto quiere decir que cada uno de los controlers dentro
    '''   de la pantalla en Proceso indicará su peso obteniendo la suma total toda la respuesta que la avanzá
    ''' 2=SQL a Ejecutar, peso que otorga este fichero de SQL al poder avanzar a la fase
    ''' </summary>
    ''' <remarks></remarks>
    Public ModoAvance As eModoAvanceRespuesta

    Protected pModoTransaccion As eModoTransaccion

    ''' <summary>
    ''' SQL de Avance
    ''' </summary>
    ''' <remarks></remarks>
    Public SQLXAvance As String


    ''' <summary>
    ''' Orden del camino
    ''' </summary>
    ''' <remarks></remarks>
    Public Orden As Integer

    ''' <summary>
    ''' Store procedure que se ejecutará al avanzar fase
    ''' </summary>
    ''' <remarks></remarks>
    Public ExeStoreProcedure As String

    ''' <summary>
    ''' Formulario que se mostrará en el cuerpo de la respeusta
    ''' </summary>
    ''' <remarks></remarks>
    Public CatalogFormularioDesignerID As String

    'Formulario que se mostrará en el cuerpo de la respeusta
    Protected pCatalogFormularioDesigner As cCatalogFormulario

    Public CatalogFormularioDesignerReadOnly As Boolean
    Public CatalogFormularioDesignerIgualFase As Boolean


    Public DynaFormularioDesigner As String
    Public DynaFormularioDesignerIgualFase As Boolean
    ''' <summary>
    ''' Se ejecutará un SQL, en el cual se indicará el Id de la siguiente fase a través agenda
    ''' </summary>
    ''' <remarks></remarks>
    Public DynaDestino As String

    ''' <summary>
    ''' Uilizado para guardar internamente el Id de la siguiente fase que se obtendrá de la ejecución de la Descripción dinámica
    ''' </summary>
    ''' <remarks></remarks>
    Protected pIdFaseDynaDestino As String


    ''' <summary>
    ''' Texto explicativo de la respuesta
    ''' </summary>
    ''' <remarks></remarks>
    Protected pDescRespuesta As String

    ''' <summary>
    ''' Indica si se confirma o no la respuesta 
    ''' </summary>
    ''' <remarks></remarks>
    Public ConfirmarAvanceFase As Boolean

    ''' <summary>
    ''' Mensaje de confirmación para realizar o no la fase
    ''' </summary>
    ''' <remarks></remarks>
    Public Msjconfirm As String

    ''' <summary>
    ''' Mensaje de Ayuda para poder realizar el avance de fase
    ''' </summary>
    ''' <remarks></remarks>
    Public MsjAyuda As String

    ''' <summary>
    ''' Mensaje de OK
    ''' </summary>
    ''' <remarks></remarks>
    Public MsjOK As String

    ''' Una vez cargadas todos los caminos (de respuesta) que indican el origen y destino<br></br>
    ''' al que se puede visitar, este campo indica que camno es el indicado.<br></br>
    ''' Este camino puede tener un sql que lo valida como visible, ya que dependiendo que datos<br></br>
    ''' en la Agenda se hayan rellenado, este SQL hará que un camino tenga que ser visible, no<br></br>
    ''' en caso contarioce<br></br>
    ''' El valor tiene que ser False para devolver un False, en el resto de casos lo volvemos a true</remarks>


    Public Vadidador As String


    ''' <summary>
    ''' Proceso al que pertenece
    ''' </summary>
    ''' <remarks></remarks>
    Public MiCatalogProceso As cCatalogProceso

    Public Sub New(ByVal aCatalogProceso As cCatalogProceso)
        MyBase.New(aCatalogProceso.MiCom)
        MiCatalogProceso = aCatalogProceso
    End Sub

    ''' <summary>
    ''' Sql que indica si el camino es visible o no
    ''' </summary>
    ''' <remarks></remarks>
    Public SQLVisible As String

    ''' <summary>
    ''' Indica si despues del avance de fase hay que salir al menú principal (o dejar operativo el proceso)
    ''' </summary>
    ''' <remarks></remarks>
    Public SalirEnAvanceFase As Boolean

    Public OmitirValidacion As Boolean

    ''' <summary>
    ''' Define las reglas a ejecutar al realizar la respuesta. Su campo 'ID', indica un campo de la tabla WF_AGENDA que se modificará cuando se<br></br>
    ''' produzca un avance de fase, siempre que el valor de la regla sea verdadero. Para definir su valor hay que utilizar cualquier distinto de vacío <br></br>
    ''' se lleve a cabo en Agenda[XXX] siendo XXX el valor del ID del elemento, Para acceder al valor de un campo propio del objeto de formulario (Como pe Documento)
    ''' accedemos mediante FORMULARIO[XXX] siendo XXX el valor del ID del elemento de Formulario. Para acceder al valor de un campo propio del objeto de Contrato
    ''' accedemos mediante CONTRATO[XXX] siendo XXX el valor del ID del elemento de Formulario<br></br>
    ''' Para utilizar functiones JScript hay que utilizar #-----SCRIPT---- Script de JavaScript ---SCRIPT#. 
    ''' Las variables   Agenda[],CONTRATO[] y FORMULARIO[] son Especiales para que javaScript recoga los aparametros desde este punto. 
    ''' En el script 'SCRIPT' en su parámetro 'id_bifurcacion' recibirá la privado de este objeto (dónde se indica este SQL) , para que se pueda ejecutar.
    ''' </summary>
    ''' <remarks></remarks>
    Protected pReglasDeCampos As Collection
    Public ReadOnly Property ReglasDeCampos() As Collection
        Get
            If pReglasDeCampos Is Nothing Then
                pReglasDeCampos = _Apunte.cReglasMotor.CargarReglasDeCamposXBifurcacion(MiCom, Me.Id)
            End If
            Return pReglasDeCampos
        End Get
    End Property


#Region "Proceso y Agenda"

    Public ReadOnly Property MiProceso() As cProceso
        Get
            If IsNothing(MiCatalogProceso) Then Return Nothing
            Return MiCatalogProceso.MiProceso
        End Get
    End Property


#End Region

#Region "Descripción de la respuesta"

    Public ReadOnly Property DescRespuesta() As String
        Get
            Return pDescRespuesta
        End Get
    End Property


#End Region

#Region "Fases"
    Public ReadOnly Property CatalogFaseOrigen() As cCatalogProcesoFase
        Get
            Dim R As cCatalogProcesoFase = Nothing
            If MiCatalogProceso.Fases.Contains(pCatalogFaseOrigenId) Then
                R = MiCatalogProceso.Fases()(pCatalogFaseOrigenId)
            End If
            Return R
        End Get
    End Property

    ''' <summary>
    '''Devuelve La Fase Destino, provocada por la respuesta
    ''' </summary>
    ''' <remarks></remarks>
    Default Public ReadOnly Property CatalogFaseDestino(ByVal ForzarRefresco As Boolean) As cCatalogProcesoFase
        Get
            Dim Ob As cCatalogProcesoFase = EjecutarDestinoDinamico(ForzarRefresco)
            If Ob Is Nothing Then
                Return CatalogFaseDestinoPredefinido
            Else
                Return Ob
            End If
        End Get
    End Property
    ''' <summary>
    '''Devuelve La Fase Destino, provocada por la respuesta
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property CatalogFaseDestinoPredefinido() As cCatalogProcesoFase
        Get
            If MiCatalogProceso.Fases.Contains(pCatalogFaseDestinoId) Then Return MiCatalogProceso.Fases()(pCatalogFaseDestinoId)
            Return Nothing
        End Get
    End Property

    Public Sub ReseteaFaseDestino()
        Me.pIdFaseDynaDestino = String.Empty
    End Sub

    ''' <summary>
    ''' Modo de transacción de la respuesta. Si no tiene ninguno indicado, se utiliza el de la configuración
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property Modotransaccion() As eModoTransaccion
        Get
            Dim ModoXDefecto As eModoTransaccion = eModoTransaccion.TransaccionSinAccion
            If Not MiCom.Habilitado("CONFIG_PROCESO_USAR_TRANSACCIONES") Then
                ModoXDefecto = eModoTransaccion.SinTransaccion
            End If
            If pModoTransaccion = eModoTransaccion.PorDefecto Then Return ModoXDefecto
            Return pModoTransaccion
        End Get
    End Property

    ''' <summary>
    ''' Ejecuta el destino dinámico (Script o SQL) y devuelve la fase resultante
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property EjecutarDestinoDinamico(Optional ByVal ForzarRefresco As Boolean = False) As cCatalogProcesoFase
        Get
            If cUtilCadena.IsNull(DynaDestino) Then Return Nothing

            If cUtilCadena.IsNull(pIdFaseDynaDestino) Or ForzarRefresco Then
                If cCalculo.StrScript2TipoCalculo(DynaDestino) = cCalculo.eTipoMotorCalculo.Script_JScript Then
                    Dim Err As String = String.Empty
                    Dim FormularioScript As cCatalogFormulario = Nothing
                    If Not Formulario Is Nothing Then
                        FormularioScript = Formulario
                    End If
                    If FormularioScript Is Nothing AndAlso Not MiProceso.CatalogFase() Is Nothing Then
                        FormularioScript = MiProceso.CatalogFase().Formulario
                    End If
                    Dim Result As cCalcResultadoScript_Proceso_DestinoDinamico = New cCalculoScriptEvaluator_Proceso_DestinoDinamico(MiCom, Id, FormularioScript, MiProceso).EvaluaScript(DynaDestino, Err)
                    If Result Is Nothing Then
                        pIdFaseDynaDestino = "."
                        Return Nothing
                    End If
                    pIdFaseDynaDestino = CStr(IIf(CDbl(Result.nextPhaseId) <= 0, ".", Result.nextPhaseId))
                Else
                    Dim MiAgenda As cAgenda = MiProceso.Agenda
                    Dim MiCatalogo As cCatalogProceso = MiProceso.CatalogProceso
                    Dim SqlX As String = cUtilSustituirVariables.SustituirVariables(MiCom, DynaDestino, MiAgenda, Id, MiCatalogo, , cDatoProceso.eModoSqlValue.SinAniadirComillas)
                    If cUtilCadena.IsNull(SqlX) Then Return Nothing
                    Try
                        Dim Sel As New cSelect_(BaseDatos, SqlX)
                        If Sel.EOF Then
                            pIdFaseDynaDestino = "."
                            Return Nothing
                        End If
                        pIdFaseDynaDestino = Sel.Campo(0).ToString
                    Catch ex As Exception
                        TrataError(ex, "EjecutarDestinoDinamico")
                        Return Nothing
                    End Try
                End If
            End If

            If pIdFaseDynaDestino = "" Or pIdFaseDynaDestino = "." Then Return Nothing

            If MiCatalogProceso.Fases.Contains(pIdFaseDynaDestino) Then
                Dim Fase As cCatalogProcesoFase = MiCatalogProceso.Fases()(pIdFaseDynaDestino)
                Log("Avanzando Fase [Agenda=" & MiProceso.AgendaId & "]-->Destino Dinámico:" & Fase.Texto & " [" & pIdFaseDynaDestino & "]", "TRAZA")
                Return Fase
            End If

            Log("Avanzando Fase [Agenda=" & MiProceso.AgendaId & "]-->EjecutarDestinoDinamico. El resultado no coincide con ninguna fase [" & pIdFaseDynaDestino & "]", "ERROR")
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Id de la fase destino predefinido (Sin contar con destinos dinámicos)
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CatalogFaseDestinoId() As String
        Get
            Return pCatalogFaseDestinoId
        End Get
        Set(ByVal value As String)
            pCatalogFaseDestinoId = value
        End Set
    End Property


    ''' <summary>
    '''Id de la fase Origen que provoca dicha respuesta
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CatalogFaseOrigenId() As String
        Get
            Return pCatalogFaseOrigenId
        End Get
        Set(ByVal value As String)
            pCatalogFaseOrigenId = value
        End Set
    End Property

    ''' <summary>
    ''' Identificador
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property Id() As String
        Get
            Return pId
        End Get
    End Property

#End Region

#Region "Formulario en el que se responde "
    Public ReadOnly Property CatalogFormularioDesigner() As cCatalogFormulario
        Get
            If MiProceso Is Nothing Then Return Nothing
            If MiProceso.Formularios Is Nothing Then Return Nothing
            If MiProceso.Formularios.Contains(CatalogFormularioDesignerID) Then
                Return MiProceso.Formularios(CatalogFormularioDesignerID)
            End If
            Return Nothing
        End Get
    End Property
#End Region

#Region "Carga"

    Public Function Load(IdRespuesta As String) As Boolean
        Dim Sel As cSelect_

        Try
            Sel = BaseDatos.Select_AllColumnsXId(MiCom.DataModel.WF_CATALOGRESPUESTA, -1, "ID", CInt(IdRespuesta), cQueryGen.eTipoDato.dtNumber, -1, CDebugItem.eTipoCodigo.SELECT, DbgInfo("Load", IdRespuesta))
            If Sel.EOF Then
                TrataError("No se ha encontrado la respuesta " & IdRespuesta, "Loada:" & IdRespuesta)
                Return False
            End If
            Return LoadBySel(Sel)
        Catch ex As Exception
            TrataError(ex, "Load:" & Me.Id)
            Return False
        End Try
    End Function


    Public Function LoadBXRow(ByRef Sel As cSelect_) As Boolean
        Return LoadBySel(Sel)
    End Function
    Public Function LoadBySel(ByRef Sel As cSelect_) As Boolean

        Try

            pId = Sel.Campo("ID").ToString
            Me.Texto = Sel.Campo("Texto").ToString
            Me.ComentarioObligatorio = Sel.CampoBool("Comentario_Obligatorio")
            Me.CatalogFaseOrigenId = Sel.Campo("Catalog_Fase_Origen").ToString
            Me.CatalogFaseDestinoId = Sel.Campo("Catalog_Fase_Destino").ToString
            Me.PesoReq = Sel.CampoNum("Peso")
            Me.ModoAvance = Sel.CampoNumSiExiste("ModoAvance", 0)
            Me.SQLXAvance = Sel.CampoSiExiste("SQLAvance", String.Empty).ToString
            Me.Orden = Sel.CampoNum("Orden")
            Me.ExeStoreProcedure = Sel.Campo("ExeStoreProcedure").ToString
            Me.CatalogFormularioDesignerID = Sel.Campo("CatalogFormularioDesigner").ToString
            Me.CatalogFormularioDesignerReadOnly = Sel.CampoBoolSiExiste("CATALOGFORMULARIODESIGNERREADO", Sel.CampoBoolSiExiste("CATALOGFORMULARIODESIGNERREADONLY", False))
            Me.CatalogFormularioDesignerIgualFase = Sel.CampoBoolSiExiste("CATALOGFORMULARIODESIGNERIGUAL", Sel.CampoBoolSiExiste("CATALOGFORMULARIODESIGNERIGUALFASE", False))
            Me.DynaFormularioDesigner = Sel.Campo("DynaFormularioDesigner").ToString
            Me.DynaFormularioDesignerIgualFase = Sel.CampoBoolSiExiste("DYNAFORMULARIODESIGNERIGUALFAS", Sel.CampoBoolSiExiste("DYNAFORMULARIODESIGNERIGUALFASE", False))
            Me.DynaDestino = Sel.Campo("DynaDestino").ToString
            Me.pDescRespuesta = Sel.Campo("DescRespuesta").ToString
            Me.ConfirmarAvanceFase = Sel.CampoBool("ConfirmarAvanceFase")
            Me.SQLVisible = Sel.CampoSiExiste("SQLVisible", String.Empty).ToString.Trim
            Me.Vadidador = Sel.CampoSiExiste("Validador", String.Empty).ToString.Trim

            Me.pInfoFormulariosDinamicosDeLaBifurcacion = Nothing
            Me.pInfoFormulariosDeLaBifurcacion = Nothing
            Me.pCatalogFormularioDesigner = Nothing
            Me.SalirEnAvanceFase = Sel.CampoBoolSiExiste("SalirEnAvanceFase", False)
            Me.OmitirValidacion = Sel.CampoBoolSiExiste("OmitirValidacion", False)
            Me.pFirmaDocumentos = Sel.CampoSiExiste("FirmaDocumentos", Nothing).ToString
            Me.Msjconfirm = Sel.CampoSiExiste("Msjconfirm", Nothing).ToString
            Me.MsjAyuda = Sel.CampoSiExiste("MsjAyuda", Nothing).ToString
            Me.MsjOK = Sel.CampoSiExiste("Msjok", Nothing).ToString
            Me.x = Sel.CampoNumSiExiste("x", 0)
            Me.y = Sel.CampoNumSiExiste("y", 0)
            Me.alto = Sel.CampoNumSiExiste("alto", 0)
            Me.ancho = Sel.CampoNumSiExiste("ancho", 0)


            Me.pModoTransaccion = CType(Sel.CampoNumSiExiste("MODOTRANS", 0), eModoTransaccion)

            Return True
        Catch ex As Exception
            TrataError(ex, "LoadBySel:" & Me.Id)
            Return False
        End Try
    End Function


#End Region
#Region "Save "
    ''' <summary>
    '''Guarda el Objeto en DB
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Save() As Boolean

        Dim Q As cQueryGen = NewQueryGen()

        Q.Table = MiCom.DataModel.WF_CATALOGRESPUESTA
        Q.Values.Add(New cQueryGen.cParam2Insert("PTIT", Texto, cQueryGen.eTipoDato.dtString, "TEXTO"))
        Q.Values.Add(New cQueryGen.cParam2Insert("Pcomob", IIf(Me.ComentarioObligatorio, 1, 0), cQueryGen.eTipoDato.dtNumber, "COMENTARIO_OBLIGATORIO"))
        Q.Values.Add(New cQueryGen.cParam2Insert("Pps", Me.PesoReq, cQueryGen.eTipoDato.dtNumber, "PESO"))
        Q.Values.Add(New cQueryGen.cParam2Insert("Por", Me.Orden, cQueryGen.eTipoDato.dtNumber, "ORDEN"))
        Q.Values.Add(New cQueryGen.cParam2Insert("Px", Me.x, cQueryGen.eTipoDato.dtNumber, "X"))
        Q.Values.Add(New cQueryGen.cParam2Insert("Py", Me.y, cQueryGen.eTipoDato.dtNumber, "Y"))
        Q.Values.Add(New cQueryGen.cParam2Insert("Pw", Me.ancho, cQueryGen.eTipoDato.dtNumber, "ANCHO"))
        Q.Values.Add(New cQueryGen.cParam2Insert("Ph", Me.alto, cQueryGen.eTipoDato.dtNumber, "ALTO"))

        Dim ColFormDesignerReadOnly As String = MiCom.DataModel.WF_CATALOGFASERESPUESTA_COL_Catalogformulariodesignerreadonly
        If Not MiCom.DataModel.Existe(MiCom.DataModel.WF_CATALOGRESPUESTA, ColFormDesignerReadOnly) Then
            ColFormDesignerReadOnly = "CATALOGFORMULARIODESIGNERREADONLY"
        End If
        Q.Values.Add(New cQueryGen.cParam2Insert("PCFDRO", IIf(Me.CatalogFormularioDesignerReadOnly, 1, 0), cQueryGen.eTipoDato.dtNumber, ColFormDesignerReadOnly))


        Dim ColFormDesignerIgualFase As String = MiCom.DataModel.WF_CATALOGFASERESPUESTA_COL_CatalogFormularioDesignerIgualFase
        If Not MiCom.DataModel.Existe(MiCom.DataModel.WF_CATALOGRESPUESTA, ColFormDesignerIgualFase) Then
            ColFormDesignerIgualFase = "CATALOGFORMULARIODESIGNERIGUALFASE"
        End If
        Q.Values.Add(New cQueryGen.cParam2Insert("PCFDIF", IIf(Me.CatalogFormularioDesignerIgualFase, 1, 0), cQueryGen.eTipoDato.dtNumber, ColFormDesignerIgualFase))

        If cUtilCadena.IsNotNull(pCatalogFaseOrigenId) Then
            Q.Values.Add(New cQueryGen.cParam2Insert("POrg", CInt(pCatalogFaseOrigenId), cQueryGen.eTipoDato.dtNumber, "CATALOG_FASE_ORIGEN"))
        End If

        If cUtilCadena.IsNotNull(pCatalogFaseDestinoId) Then
            Q.Values.Add(New cQueryGen.cParam2Insert("PDst", CInt(pCatalogFaseDestinoId), cQueryGen.eTipoDato.dtNumber, "CATALOG_FASE_DESTINO"))
        End If


        If cUtilCadena.IsNull(Me.Id) Then
            Return pInsert(Q)
        End If

        Return pUpdate(Q)

    End Function

    ''' <summary>
    ''' Actualiza el objeto
    ''' </summary>
    ''' <param name="Q">cQueryGen en la que se ha configurado toda el INSERT necesario</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function pUpdate(ByVal Q As cQueryGen) As Boolean
        Try
            Q.TipoOperacion = cQueryGen.eTipoOperacion.update
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("ID", cQueryGen.eTipoCond.Equal, Q.AddParam("PId", CInt(Me.Id), cQueryGen.eTipoDato.dtNumber)))

            Q.Build_And_Execute_Update()
            Return True
        Catch ex As Exception
            TrataError(ex, "pUpdate[" & Me.Id & "]")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Inserta el objeto en la DB
    ''' </summary>
    ''' <param name="Q">cQueryGen en la que se ha configurado toda el INSERT necesario</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function pInsert(ByVal Q As cQueryGen) As Boolean
        Try
            Q.TipoOperacion = cQueryGen.eTipoOperacion.Insert
            pId = Q.Build_And_Execute_Insert_And_GetId("ID")
            Return True
        Catch ex As Exception
            TrataError(ex, "pInsert")
            Return False
        End Try
    End Function

#End Region

#Region "Delete"
    ''' <summary>
    ''' Borra de la tabla WF_CATALOGRESPUESTA el camino. 
    ''' </summary>
    ''' <param name="MensajeError"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Delete(ByRef MensajeError As String) As Boolean
        Try


            If Not MiCatalogProceso Is Nothing Then
                If Not MiCatalogProceso.SePuedeBorrarBifurcacion(Me) Then
                    MensajeError = MiCom.GetWord("¬El camino no puede borrarse")
                    Return False
                End If
            End If
            If EnUso() Then
                MensajeError = MiCom.GetWord("¬El camino no puede borrarse") & ". " & MiCom.GetWord("¬El camino ya ha sido utilizado")
                Return False
            End If

            'Delete de la WF_CATALOGRESPUESTA
            Dim Q As cQueryGen = NewQueryGen()
            Q.TipoOperacion = cQueryGen.eTipoOperacion.Delete

            Q.Table = MiCom.DataModel.WF_CATALOGRESPUESTA
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("ID", cQueryGen.eTipoCond.Equal, Q.AddParam(New cQueryGen.cParam("PId", CInt(Me.Id), cQueryGen.eTipoDato.dtNumber))))
            Q.Build_And_Execute_Delete()



            Return True
        Catch ex As Exception
            TrataError(ex, "Delete [" & Me.Texto & ":" & Me.Id & "]")
            Return False
        End Try
    End Function



    ''' <summary>
    ''' Comprueba que el camino se ha utilizado
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EnUso() As Boolean
        Dim Sel As cSelect_ = Nothing
        Try
            Dim Q As cQueryGen = NewQueryGen()
            Q.Top = 1
            Q.Table = MiCom.DataModel.WF_HISTORIALPROCESO
            Q.Columnas.Add(New cQueryGen.cExpCol("ID"))
            Q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("CATALOG_RESPUESTA", cQueryGen.eTipoCond.Equal, Q.AddParam(New cQueryGen.cParam("PR", CInt(Me.Id), cQueryGen.eTipoDato.dtNumber))))
            Sel = Q.Build_And_Execute_Select
            Return (Not Sel.EOF)
        Catch ex As Exception
            Me.TrataError(ex, "EnUso [" & Me.Texto & ":" & Me.Id & "]")
            Return True
        Finally
            If Not Sel Is Nothing Then Sel.Close()
        End Try

    End Function

#End Region

#Region "Información del formularios"

    ''' <summary>
    ''' Colección que indica los formularios dynámicos asign iados a la respuesta
    ''' </summary>
    ''' <remarks></remarks>
    Protected pInfoFormulariosDinamicosDeLaBifurcacion As cInfoFormularios
    Public ReadOnly Property InfoFormulariosDinamicoDeLaBifurcacion(Optional ByVal ForzarRefresco As Boolean = False) As cInfoFormularios
        Get
            If pInfoFormulariosDinamicosDeLaBifurcacion Is Nothing Or ForzarRefresco Then
                Me.pLeer_InfoDynaFormularioDesigner()
            End If
            Return Me.pInfoFormulariosDinamicosDeLaBifurcacion
        End Get
    End Property

    ''' <summary>
    ''' Lee los formularios dinámicos de la respuesta (por Script o por SQL)
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub pLeer_InfoDynaFormularioDesigner()
        Try
            If DynaFormularioDesigner Is Nothing Or DynaFormularioDesigner = String.Empty Then Exit Sub

            If cCalculo.StrScript2TipoCalculo(DynaFormularioDesigner) = cCalculo.eTipoMotorCalculo.Script_JScript Then
                pCargarformularioDynamicoDeLaFase_XJScript()
            Else
                pCargarformularioDynamicoDeLaFase_XSQL()
            End If
        Catch ex As Exception
            TrataError(ex, "pLeer_InfoDynaFormularioDesigner")
        End Try
    End Sub

    ''' <summary>
    ''' Carga los formularios dinámicos a partir del SQL
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub pCargarformularioDynamicoDeLaFase_XSQL()
        Try
            Dim MiAgenda As cAgenda = MiProceso.Agenda
            Dim MiCatalogo As cCatalogProceso = MiProceso.CatalogProceso
            Dim SqlX As String = cUtilSustituirVariables.SustituirVariables(MiCom, DynaFormularioDesigner, MiAgenda, Id, MiCatalogo, , cDatoProceso.eModoSqlValue.SinAniadirComillas)
            If cUtilCadena.IsNull(SqlX) Then Exit Sub

            pInfoFormulariosDinamicosDeLaBifurcacion = New cInfoFormularios
            Try
                Dim Sel As New cSelect_(BaseDatos, SqlX)
                While Not Sel.EOF
                    Dim Info As New cInfoFormularioDinamico
                    Info.DynaFormNombreForm = Sel.CampoSiExiste(0, String.Empty).ToString
                    If Sel.ExisteCampo(1) Then
                        Info.DynaFormSoloLectura = Sel.CampoBool(1)
                    End If
                    If Sel.ExisteCampo(2) Then
                        Info.DynaFormFoco = Sel.CampoBool(2)
                    End If
                    Info.EsFormularioDinamico = True
                    If MiCatalogProceso.Formularios.Contains(Info.DynaFormNombreForm) Then
                        Info.Formulario = MiCatalogProceso.Formularios()(Info.DynaFormNombreForm)
                    End If
                    pInfoFormulariosDinamicosDeLaBifurcacion.Add(Info)
                    Sel.MoveNext()
                End While
            Catch exSel As Exception
                pInfoFormulariosDinamicosDeLaBifurcacion = Nothing
                TrataError(exSel, "pCargarformularioDynamicoDeLaFase_XSQL")
                Exit Sub
            End Try
        Catch ex As Exception
            TrataError(ex, "pCargarformularioDynamicoDeLaFase_XSQL")
        End Try
    End Sub

    ''' <summary>
    ''' Carga el formulario dinámico a partir del Script
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub pCargarformularioDynamicoDeLaFase_XJScript()
        Try
            Dim Err As String = String.Empty
            Dim Info As New cInfoFormularioDinamico
            Dim Result As cCalcResultadoScript_Proceso_FormularioDynamico = New cCalculoScriptEvaluator_Proceso_FormularioDynamico(MiCom, Id, MiProceso, Info).EvaluaScript(DynaFormularioDesigner, Err)
            If Result Is Nothing Then Exit Sub

            pInfoFormulariosDinamicosDeLaBifurcacion = New cInfoFormularios
            Info.EsFormularioDinamico = True
            If MiCatalogProceso.Formularios.Contains(Info.DynaFormNombreForm) Then
                Info.Formulario = MiCatalogProceso.Formularios()(Info.DynaFormNombreForm)
            End If
            If Not Info.Formulario Is Nothing Or Info.DynaFormNombreForm = "" Then
                pInfoFormulariosDinamicosDeLaBifurcacion.Add(Info)
            End If
        Catch ex As Exception
            TrataError(ex, "pCargarformularioDynamicoDeLaFase_XJScript")
        End Try
    End Sub

    ''' <summary>
    ''' Carga los formularios de la bifurcación, tanto los predefinidos como los dinámicos
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub Load_pInfoFormulariosDeLaBifurcacion()
        Dim FaseOrigen As cCatalogProcesoFase = CatalogFaseOrigen
        pInfoFormulariosDeLaBifurcacion = New cInfoFormularios

        Dim Info As cInfoFormularioDinamico = Nothing
        If CatalogFormularioDesignerIgualFase Then
            For Each Info In FaseOrigen.InfoFormulariosDeLaFase
                If Not Info.EsFormularioDinamico Then
                    pInfoFormulariosDeLaBifurcacion.Add(Info)
                End If
            Next
        Else
            Info = New cInfoFormularioDinamico
            Info.DynaFormNombreForm = CatalogFormularioDesignerID
            Info.DynaFormSoloLectura = CBool(IIf(FaseOrigen.CatalogFormularioDesignerReadOnly, True, CatalogFormularioDesignerReadOnly))
            Info.DynaFormFoco = False
            Info.EsFormularioDinamico = False
            Info.Formulario = CatalogFormularioDesigner
            pInfoFormulariosDeLaBifurcacion.Add(Info)
        End If

        If DynaFormularioDesignerIgualFase Then
            For Each Info In FaseOrigen.InfoFormulariosDeLaFase
                If Info.EsFormularioDinamico Then
                    pInfoFormulariosDeLaBifurcacion.Add(Info)
                End If
            Next
        ElseIf Not InfoFormulariosDinamicoDeLaBifurcacion() Is Nothing Then
            For Each Info In InfoFormulariosDinamicoDeLaBifurcacion()
                pInfoFormulariosDeLaBifurcacion.Add(Info)
            Next
        End If
    End Sub

    ''' <summary>
    '''Esta función se encarga de rellenar las propiedades de la Clase en su
    ''' Formulario(Ó formularios Dìnámicos)  y Formularios en Modo Consulta(A parte de este)
    ''' Los Formularios en modo consulta, serán verificados, acorde al criterio que marque la respúesta.:
    ''' 1= Formularios Asociados A La Fase: Serán colocados, todos menos El Formularioo Con foco, 
    '''      es decir, todos los formularios que no sean el que se carga dinámicamente a consecuencia del resultado de la respuesta.
    ''' 2= Formularios Asociados a la respuesta(dinámicamente&Normales), y que no sean: 
    '''      El ID del Formulario con foco , ó uno de los que se han creado dinamicamente para casase con el formulario con foco.
    ''' 3= Resto de formularios del proceso, que no sean los calculados en los puntos anteriores.
    ''' </summary>
    ''' <remarks></remarks>
    Protected pInfoFormulariosDeLaBifurcacion As cInfoFormularios
    Public ReadOnly Property InfoFormulario() As cInfoFormularioDinamico
        Get
            If pInfoFormulariosDeLaBifurcacion Is Nothing Then Me.Load_pInfoFormulariosDeLaBifurcacion()
            If pInfoFormulariosDeLaBifurcacion Is Nothing Then Return Nothing
            Return pInfoFormulariosDeLaBifurcacion.InfoFormularioConFoco
        End Get
    End Property
    Public ReadOnly Property InfoFormulariosDeLaBifurcacion() As cInfoFormularios
        Get
            If pInfoFormulariosDeLaBifurcacion Is Nothing Then Me.Load_pInfoFormulariosDeLaBifurcacion()
            Return Me.pInfoFormulariosDeLaBifurcacion
        End Get
    End Property

    ''' <summary>
    ''' Procedimiento que devuelve los documentos a firmar
    ''' </summary>
    ''' <remarks></remarks>
    Protected pFirmaDocumentos As String

    ''' <summary>
    ''' Posición y tamaño del camino en el diagrama
    ''' </summary>
    ''' <remarks></remarks>
    Public x As Integer
    Public y As Integer
    Public alto As Integer
    Public ancho As Integer
#End Region

#Region "Formularios"

    ''' <summary>
    ''' Formulario en el que se responde
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Formulario() As cCatalogFormulario_Proceso
        Get
            Dim Inf As cInfoFormularioDinamico = InfoFormulario
            If Inf Is Nothing Then Return Nothing
            Return CType(Inf.Formulario, cCatalogFormulario_Proceso)
        End Get
    End Property


    ''' <summary>
    ''' Recupera los formulario para poderlos utilizar en modo consulta
    ''' </summary>
    ''' <param name="Idbifurcacion"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FormulariosEnModoConsulta_(Optional ByVal Idbifurcacion As String = "") As Collection

        Get
            Dim ColR As New Collection
            Dim L As ArrayList = InfoFormulariosEnModoConsulta_(Idbifurcacion)
            If L Is Nothing Then Return New Collection
            For Each Info As cInfoFormularioDinamico In L
                If Not Info.Formulario Is Nothing Then
                    If Not ColR.Contains(Info.DynaFormNombreForm) Then ColR.Add(Info.Formulario, Info.DynaFormNombreForm)
                End If
            Next
            Return ColR
        End Get
    End Property

    Public ReadOnly Property InfoFormulariosEnModoConsulta_(Optional ByVal Idbifurcacion As String = "") As ArrayList
        Get
            If pInfoFormulariosDeLaBifurcacion Is Nothing Then Me.Load_pInfoFormulariosDeLaBifurcacion()
            If pInfoFormulariosDeLaBifurcacion Is Nothing Then Return New ArrayList
            Dim ColL As ArrayList = pInfoFormulariosDeLaBifurcacion.InfoFormulariosSinFoco
            If ColL Is Nothing Then Return New ArrayList

            Return ColL

        End Get
    End Property

#End Region

#Region "Evaluamos el SQLVisible"

    ''' <summary>
    ''' Evalua si la bifurcacion es visible, aplicando, o no el sQLVisible
    ''' </summary>
    ''' <remarks></remarks>
    Public Function EvaluarSQLVisible() As Boolean
        Try
            If cUtilCadena.IsNull(Me.SQLVisible) Then Return True 'No hay sql , lo damos por visible
            Dim MiAgenda As cAgenda = Nothing

            'Ejecutamos el SQL
            'Establecemos la agenda para que traiga los valores de las claves primeras en caso de trabajar con historicos
            If Not MiCatalogProceso Is Nothing Then
                If Not MiCatalogProceso.MiProceso Is Nothing Then
                    MiAgenda = MiCatalogProceso.MiProceso.Agenda
                End If
            End If

            If cCalculo.StrScript2TipoCalculo(Me.SQLVisible) = cCalculo.eTipoMotorCalculo.Script_JScript Then
                Dim Err As String = String.Empty
                Dim EvaluatorScript As New cCalculoScriptEvaluator_Proceso_RespuestaVisible(MiCom, Id, Me.MiProceso)
                Dim Result As cCalcResultadoScript_Proceso_RespuestaVisible = EvaluatorScript.EvaluaScript(Me.SQLVisible, Err)

                If Result Is Nothing Then
                    Return True
                End If
                Return CBool(Result.visible)

            Else
                Dim SqlX As String = cUtilSustituirVariables.SustituirVariables(Me.MiCom, Me.SQLVisible, MiAgenda, Me.Id, MiCatalogProceso, , cDatoProceso.eModoSqlValue.SinAniadirComillas)
                Dim Sel As New cSelect_(BaseDatos, SqlX)
                If Sel.EOF Then Return True
                Return Sel.CampoBool(0)
            End If

        Catch ex As Exception
            TrataError(ex, "EvaluarSQLVisible")
            Return True
        End Try
    End Function

#End Region

#Region "Roles que se notifican "



    ''' <summary>
    ''' Rellena de información que se notifica- De la Tabla WF_CATALOG_NOTIFICACION_RESPUESTA
    ''' </summary>
    ''' <remarks></remarks>
    Public Function RolesNotificados() As Collection

        Try

            Dim ColNotificados As New Collection
            'Recuperamos lo de la tabla WF_CATALOG_NOTIFICACION_RESPUESTA
            Dim Sel As cSelect_ = BaseDatos.Select_ListOfColumnXId(MiCom.DataModel.WF_CATALOG_NOTIFICACION_RESPUESTA, -1, "CATALOG_TIPOROL", "CATALOG_RESPUESTA", CInt(Me.Id), cQueryGen.eTipoDato.dtNumber, -1, CDebugItem.eTipoCodigo.SELECT, DbgInfo("RolesNotificados"))
            While Not Sel.EOF
                Dim IdRol As String = Sel.Campo(0).ToString
                Dim CatalogRol As cCatalogRol = cCatalogRol.GetApropiateRolObject(MiCom, IdRol, MiProceso)

                If Not CatalogRol Is Nothing Then
                    If Not ColNotificados.Contains(CatalogRol.Id) Then ColNotificados.Add(CatalogRol, CatalogRol.Id)
                End If
                Sel.MoveNext()

            End While
            Sel.Close()

            Return ColNotificados

        Catch ex As Exception
            Me.TrataError(ex, "AgregarParticipantes")
            Return Nothing
        End Try

    End Function



#End Region

#Region "Validación"

    ''' <summary>
    ''' Ejecuta el validador de la respuesta (Script o SQL) y devuelve el mensaje de error, vacío si es correcto
    ''' </summary>
    ''' <param name="FormularioParaValidar"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ValidarRespuesta(ByVal FormularioParaValidar As cCatalogFormulario) As String
        Dim Err As String = String.Empty
        Try
            Dim MiAgenda As cAgenda = Nothing
            If Not MiProceso Is Nothing AndAlso Not MiProceso.Agenda Is Nothing Then
                MiAgenda = MiProceso.Agenda
            End If

            If cUtilCadena.IsNull(Vadidador) Then Return String.Empty

            If cCalculo.StrScript2TipoCalculo(Vadidador) = cCalculo.eTipoMotorCalculo.Script_JScript Then
                Dim Result As cCalcResultadoScript_Proceso_ValidadorFase = New cCalculoScriptEvaluator_Proceso_ValidadorFase(MiCom, Id, FormularioParaValidar, MiProceso).EvaluaScript(Vadidador, Err)
                If Result Is Nothing Then Return String.Empty
                Return Result.err
            End If

            Dim SqlX As String = cUtilSustituirVariables.SustituirVariables(MiCom, Vadidador, MiAgenda, Id, MiCatalogProceso, FormularioParaValidar, cDatoProceso.eModoSqlValue.AniadirComillas)
            Dim Sel As New cSelect_(BaseDatos, SqlX)
            If Sel.EOF Then Return ""
            Return Sel.Campo(0).ToString.Trim
        Catch ex As Exception
            TrataError(ex, "ValidarRespuesta", , True)
            Return ex.Message
        End Try
    End Function

#End Region

#Region "Firma de documentos"

    ''' <summary>
    ''' Devuelve los documentos pendientes de firmar en la respuesta
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DocumentosParafirmar() As Collection
        Try
            Dim ColDocumentos As New Collection
            If cUtilCadena.IsNull(pFirmaDocumentos) Then Return ColDocumentos

            Dim Parametros As New Dictionary(Of String, Object)
            Parametros.Add("AGENDA", CInt(MiProceso.AgendaId))
            Parametros.Add("CONTRATO", MiCom.MiContratoId)
            Parametros.Add("RESPUESTA", CInt(Id))

            Dim Sel As cSelect_ = BaseDatos.EjecutarPA(pFirmaDocumentos, Parametros, CDebugItem.eTipoCodigo.EXEC, String.Empty, -1)
            If Sel Is Nothing Then Return ColDocumentos

            While Not Sel.EOF
                Dim Campo0 As String = Sel.Campo(0).ToString
                Dim Campo1 As String = Sel.Campo(1).ToString
                Dim Campo2 As String = Sel.Campo(2).ToString
                Dim Campo3 As String = Sel.Campo(3).ToString
                Dim Campo4 As String = Sel.Campo(4).ToString
                Dim Campo5 As String = Sel.Campo(5).ToString
                Dim NombreFichero As String = Sel.Campo(6).ToString
                Dim XmlDatosFirma As String = Sel.Campo(7).ToString
                Dim DLFichero As Integer = Sel.CampoNumSiExiste(8, 0)
                Dim Campo9 As String = Sel.CampoSiExiste(9, String.Empty).ToString
                Dim Campo10 As String = Sel.CampoSiExiste(10, String.Empty).ToString

                Dim DatosFirma As New cDatosFirmaXDocumento(MiCom, Campo0, Campo1, Campo2, Campo3, Campo4, Campo9, Campo5, Campo10)
                DatosFirma.NombreFichero = NombreFichero
                DatosFirma.DLFichero = DLFichero
                If Not cUtilCadena.IsNull(XmlDatosFirma) Then
                    DatosFirma.LoadXmlDatosfirma(XmlDatosFirma)
                End If
                If DatosFirma.DatosFirmaXContrato(MiCom.MiContratoId.ToString) Is Nothing Then
                    Dim Clave As String = (DatosFirma.NBTabla & "+" & DatosFirma.NBColumnaFichero & "+" & DatosFirma.IDValue).ToLower.Trim
                    If Not ColDocumentos.Contains(Clave) Then ColDocumentos.Add(DatosFirma, Clave)
                End If
                Sel.MoveNext()
            End While

            Return ColDocumentos
        Catch ex As Exception
            TrataError(ex.Message, "ComprobarEstadoDeFirma")
            Return New Collection
        End Try
    End Function

#End Region

#Region "Diagrama"

    ''' <summary>
    ''' Genera la estructura del camino para el diagrama
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GeneraEstrucutraParaGrafico() As cDiagramaWFRespuesta
        Dim Diagrama As New cDiagramaWFRespuesta
        Diagrama.id = Id
        Diagrama.title = Texto
        Diagrama.x = CInt(x / 10)
        Diagrama.y = CInt(y / 10)
        Diagrama.alto = CInt(alto / 10)
        Diagrama.ancho = CInt(ancho / 10)
        Diagrama.origen = CatalogFaseOrigenId
        Diagrama.destino = CatalogFaseDestinoId
        If Not MiCatalogProceso Is Nothing Then
            Diagrama.sePuedeBorrar = MiCatalogProceso.SePuedeBorrarBifurcacion(Me)
        Else
            Diagrama.sePuedeBorrar = True
        End If
        Return Diagrama
    End Function

#End Region

    Public Enum eModoAvanceRespuesta
        PesoXRespuesta = 0
        PesoXArea = 1
        PesoXSQL = 2

    End Enum

    Public Enum eModoTransaccion
        ''' <summary>
        ''' La transacción vendrá predefinida por el proceso
        ''' </summary>
        ''' <remarks></remarks>
        PorDefecto = 0
        ''' <summary>
        ''' No se utiliza transacción
        ''' </summary>
        ''' <remarks></remarks>
        SinTransaccion = 1
        ''' <summary>
        ''' Se abre y cierra una transacción NADA MÄS
        ''' </summary>
        ''' <remarks></remarks>
        TransaccionSinAccion = 2
        ''' <summary>
        ''' Se abre y cierra la transacción. En caso de que se produzca algún error al cerrar, es muy
        ''' probable que se abra el formulario como Informado porque sí que se ha llegado correctamente
        ''' hasta el final de la transacción
        ''' </summary>
        ''' <remarks></remarks>
        TransaccionConAccion = 3
        ''' <summary>
        ''' Se abre y cierra la transacción + ejecución previa del PA
        ''' </summary>
        ''' <remarks></remarks>
        TransaccionConAccionYEjecucion = 4

    End Enum
End Class
