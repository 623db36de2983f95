' Builds the ordered collection of workflow buttons for one level, read from the
' WF_CATALOGPROCESOBOTON table: the global defaults, a catalog process or one of its phases. Every
' constructor ends in Cargar, which empties the collection, stores the process and phase ids and
' queries the rows of that exact level. Only the global level, where both ids are null, is first
' seeded with the predefined buttons, and its table rows then go through Reemplazar instead of
' Add. The process and phase constructors also keep the level above in pNivelSuperior: the global
' defaults for a process, and the process's buttons for a phase.
Option Strict Off
Option Explicit On

Imports _Comunes

<System.Serializable()> Public Class cCatalogProcesoBotones
    Inherits cCatalogBotonesBase
    ''' <summary>
    ''' Ids of the loaded level. Cargar stores an empty string here when the matching argument is
    ''' null, so empty means the global level or the process-wide level.
    ''' </summary>
    Protected CatalogProceso As String = String.Empty
    Protected CatalogFase As String = String.Empty


    ''' <summary>
    ''' Global level, with no parent level: the predefined buttons, overlaid by the table rows whose
    ''' CATALOGPROCESO is null.
    ''' </summary>
    Public Sub New(ByVal aCom As cComunArea)
        MyBase.New(aCom)
        pNivelSuperior = Nothing
        Cargar(Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' Botones del proceso de la agenda ( cargándolos por defecto o de BD segun el proceso tenga sus botones configurados)
    ''' </summary>
    ''' <param name="aAgenda"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal aAgenda As cAgenda)
        MyBase.New(aAgenda.MiCom)
        ' An agenda without a process falls back to the global level. With a process it loads that
        ' process's process-wide buttons and keeps the global defaults as parent. Cargar resets
        ' the collection and ids set here.
        If (Not aAgenda.Proceso Is Nothing) Then
            pProcesosBotones = New Collection
            CatalogProceso = String.Empty
            CatalogFase = String.Empty
            pNivelSuperior = aAgenda.MiCom.GetProcesoBotonesXDefecto
            Cargar(aAgenda.Proceso.CatalogProcesoId, Nothing)
        Else
            Cargar(Nothing, Nothing)
        End If
    End Sub
    Public Sub New(ByVal aProceso As cCatalogProceso)
        MyBase.New(aProceso.MiCom)
        pProcesosBotones = New Collection
        CatalogProceso = aProceso.Id
        CatalogFase = String.Empty
        ' The parent of a process level is the global default button set.
        pNivelSuperior = aProceso.MiCom.GetProcesoBotonesXDefecto
        Cargar(aProceso.Id, Nothing)
    End Sub
    ''' <summary>
    ''' Proceso botones de una fase (si la fase no los tiene, le pasa los del proceso como NivelSuperior
    ''' </summary>
    ''' <param name="aFase"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal aFase As cCatalogProcesoFase)
        MyBase.New(aFase.MiCom)
        pProcesosBotones = New Collection
        CatalogProceso = aFase.MiCatalogProceso.Id
        CatalogFase = aFase.ID
        ' For a phase, the parent is the owning process's button set, obtained through
        ' ProcesoBotones(False).
        pNivelSuperior = aFase.MiCatalogProceso.ProcesoBotones(False)
        Cargar(aFase.MiCatalogProceso.Id, aFase.ID)
    End Sub
     
    ''' <summary>
    ''' Carga los Botones predefinidos del Módulo (para el ejemplo de personalizar los botones en el propio proceso)
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CargarPredefinidos()
        ' Adds 27 predefined buttons in a fixed order: record actions first, then section buttons,
        ' then print and open-in-new-window. That order becomes the collection order. A failure
        ' while creating one skips all the buttons after it.
        Try
            Add(cCatalogProcesoBoton.CrearBotonPredefinidoXTipo(MiCom, cCatalogProcesoBoton.eBotonPredefinido.GuardarYSalir))

            Add(cCatalogProcesoBoton.CrearBotonPredefinidoXTipo(MiCom, cCatalogProcesoBoton.eBotonPredefinido.Guardar))
            Add(cCatalogProcesoBoton.CrearBotonPredefinidoXTipo(MiCom, cCatalogProcesoBoton.eBotonPredefinido.Refrescar))
            Add(cCatalogProcesoBoton.CrearBotonPredefinidoXTipo(MiCom, cCatalogProcesoBoton.eBotonPredefinido.Asumir))
            Add(cCatalogProcesoBoton.CrearBotonPredefinidoXTipo(MiCom, cCatalogProcesoBoton.eBotonPredefinido.Delegar))
            Add(cCatalogProcesoBoton.CrearBotonPredefinidoXTipo(MiCom, cCatalogProcesoBoton.eBotonPredefinido.AniadirDelegado))
            Add(cCatalogProcesoBoton.CrearBotonPredefinidoXTipo(MiCom, cCatalogProcesoBoton.eBotonPredefinido.AniadirParticipante))
            Add(cCatalogProcesoBoton.CrearBotonPredefinidoXTipo(MiCom, cCatalogProcesoBoton.eBotonPredefinido.AniadirNotificado))
            Add(cCatalogProcesoBoton.CrearBotonPredefinidoXTipo(MiCom, cCatalogProcesoBoton.eBotonPredefinido.AniadirDocumento))
            Add(cCatalogProcesoBoton.CrearBotonPredefinidoXTipo(MiCom, cCatalogProcesoBoton.eBotonPredefinido.MarcaDeSeguimiento))
            Add(cCatalogProcesoBoton.CrearBotonPredefinidoXTipo(MiCom, cCatalogProcesoBoton.eBotonPredefinido.Eliminar))
            Add(cCatalogProcesoBoton.CrearBotonPredefinidoXTipo(MiCom, cCatalogProcesoBoton.eBotonPredefinido.Salir))
            Add(cCatalogProcesoBoton.CrearBotonPredefinidoXTipo(MiCom, cCatalogProcesoBoton.eBotonPredefinido.Responder))
            Add(cCatalogProcesoBoton.CrearBotonPredefinidoXTipo(MiCom, cCatalogProcesoBoton.eBotonPredefinido.ResponderYNotificarAInteresados))
            Add(cCatalogProcesoBoton.CrearBotonPredefinidoXTipo(MiCom, cCatalogProcesoBoton.eBotonPredefinido.ResponderYNotificarATodos))
            Add(cCatalogProcesoBoton.CrearBotonPredefinidoXTipo(MiCom, cCatalogProcesoBoton.eBotonPredefinido.Anterior))
            Add(cCatalogProcesoBoton.CrearBotonPredefinidoXTipo(MiCom, cCatalogProcesoBoton.eBotonPredefinido.AniadirProxima))
            Add(cCatalogProcesoBoton.CrearBotonPredefinidoXTipo(MiCom, cCatalogProcesoBoton.eBotonPredefinido.Siguiente))

            Add(cCatalogProcesoBoton.CrearBotonPredefinidoXTipo(MiCom, cCatalogProcesoBoton.eBotonPredefinido.Proceso))
            Add(cCatalogProcesoBoton.CrearBotonPredefinidoXTipo(MiCom, cCatalogProcesoBoton.eBotonPredefinido.AgendaDatos))
            Add(cCatalogProcesoBoton.CrearBotonPredefinidoXTipo(MiCom, cCatalogProcesoBoton.eBotonPredefinido.Fases))
            Add(cCatalogProcesoBoton.CrearBotonPredefinidoXTipo(MiCom, cCatalogProcesoBoton.eBotonPredefinido.Participantes))
            Add(cCatalogProcesoBoton.CrearBotonPredefinidoXTipo(MiCom, cCatalogProcesoBoton.eBotonPredefinido.Documentos))
            Add(cCatalogProcesoBoton.CrearBotonPredefinidoXTipo(MiCom, cCatalogProcesoBoton.eBotonPredefinido.Seguimiento))
            Add(cCatalogProcesoBoton.CrearBotonPredefinidoXTipo(MiCom, cCatalogProcesoBoton.eBotonPredefinido.Respuestas))

            Add(cCatalogProcesoBoton.CrearBotonPredefinidoXTipo(MiCom, cCatalogProcesoBoton.eBotonPredefinido.Imprimir))
            Add(cCatalogProcesoBoton.CrearBotonPredefinidoXTipo(MiCom, cCatalogProcesoBoton.eBotonPredefinido.AbrirEnNuevaVentana))
        Catch ex As Exception
            TrataError(ex, "CargarPredefinidos")
        End Try
    End Sub

    ''' <summary>
    ''' Loads the buttons of one level. For example, ("12", Nothing) selects CATALOGPROCESO = 12 AND
    ''' CATALOGFASE IS NULL, ("12", "3") selects phase 3 of process 12, and (Nothing, Nothing)
    ''' selects the rows with a null process.
    ''' </summary>
    Public Sub Cargar(ByVal aIdProceso As String, ByVal aIdFase As String)
        Dim lrs As _Comunes.cSelect_ = Nothing
        Dim lItm As cCatalogProcesoBoton = Nothing

        Try
            pProcesosBotones = New Collection
            CatalogProceso = IIf(cUtilCadena.IsNull(aIdProceso), "", aIdProceso)
            CatalogFase = IIf(cUtilCadena.IsNull(aIdFase), "", aIdFase)
            ' Predefined buttons are seeded only when both ids are null. The call (Nothing, "3")
            ' skips them but still stores "3" in CatalogFase.
            If (cUtilCadena.IsNull(aIdProceso) And cUtilCadena.IsNull(aIdFase)) Then
                CargarPredefinidos()
            End If
            With NewQueryGen()
                .Table = MiCom.DataModel.WF_CATALOGPROCESOBOTON
                .WhereCondition.Booleancond = _Comunes.cQueryGen.eBooleanCond.AND_
                ' With no process id the phase is not filtered at all, so (Nothing, "3") reads the
                ' same rows as the global level.
                If (cUtilCadena.IsNull(aIdProceso) = True) Then
                    .WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond("CATALOGPROCESO", _Comunes.cQueryGen.eTipoCond.IsNull, New _Comunes.cQueryGen.cExpNull))
                Else
                    ' Ids are converted with CInt. A non-numeric id throws, which lands in the
                    ' Catch and leaves the freshly emptied collection empty.
                    .WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond("CATALOGPROCESO", _Comunes.cQueryGen.eTipoCond.Equal, .AddParam(New _Comunes.cQueryGen.cParam("PCPR", CInt(aIdProceso), _Comunes.cQueryGen.eTipoDato.Entero))))
                    If (cUtilCadena.IsNull(aIdFase) = True) Then
                        .WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond("CATALOGFASE", _Comunes.cQueryGen.eTipoCond.IsNull, New _Comunes.cQueryGen.cExpNull))
                    Else
                        .WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond("CATALOGFASE", _Comunes.cQueryGen.eTipoCond.Equal, .AddParam(New _Comunes.cQueryGen.cParam("PFS", CInt(aIdFase), _Comunes.cQueryGen.eTipoDato.Entero))))
                    End If
                End If
                ' Rows come sorted by group, then by order within the group, so buttons are added
                ' in display order.
                .OrderBy = _Comunes.cQueryGen._Str2ListOfColumns("GRUPO,ORDEN")
                .DbgTipo = _Comunes.CDebugItem.eTipoCodigo.config
                .DbgInfo = DbgInfo("Cargar")
                lrs = .Build_And_Execute_Select
            End With

            Do While lrs.EOF = False
                lItm = New cCatalogProcesoBoton(MiCom)
                ' Rows that LoadxRow rejects are skipped, but the cursor still advances past them.
                If (lItm.LoadxRow(lrs) = True) Then
                    ' At the global level the collection already holds the predefined buttons, so
                    ' table rows go through Reemplazar instead of being added beside them.
                    If (cUtilCadena.IsNull(aIdProceso) = True) And (cUtilCadena.IsNull(aIdFase) = True) Then
                        'Se le pasaban los del proceso (desactivados o no si los genera por defecto) si no hay BD
                        Reemplazar(lItm)
                    Else
                        Add(lItm)
                    End If
                End If
                lrs.MoveNext()
            Loop
        Catch ex As Exception
            ' The error is reported with both ids and is not rethrown, so the caller gets whatever
            ' buttons were loaded before the failure.
            TrataError(ex, "Cargar (aIdProceso=" & aIdProceso & " Idfase=" & aIdFase & ")")
        End Try
    End Sub
End Class
