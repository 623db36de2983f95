''' <summary>
''' Provides a form that is bound to a process catalog and shares its field data with the process's
''' own data collection. When a field is loaded, an existing process datum with the same name is
''' reused and attached to this form. A new datum is created otherwise. Either way the datum ends up
''' in both the form's collection and the process's collection. Assigning MiCatalogProceso also sets
''' the record id from the process agenda. Data loading runs in a fixed order: make sure the
''' structure is loaded, delegate to any conditional form, load joined tables, clear change marks,
''' move to phase 4, then re-evaluate and delegate to the conditional form.
''' </summary>
<Serializable()> _
Public Class cCatalogFormulario_Proceso
    Inherits cCatalogFormulario

    Public Sub New(ByVal aCom As cComunArea)
        MyBase.New(aCom)
        ' The record key field is named Agenda, which matches the MiCatalogProceso setter that
        ' takes IdRegistroDatos from the process's AgendaId.
        NbCampoID = "Agenda"
    End Sub

    Protected pCatalogProceso As cCatalogProceso = Nothing

    Public ReadOnly Property DatosProceso As Collection
        Get
            ' This returns Nothing until MiCatalogProceso is set. CargaDatoDelFormulario
            ' dereferences it directly, so without a process catalog that method fails into its
            ' catch and returns Nothing.
            If pCatalogProceso Is Nothing Then Return Nothing
            Return pCatalogProceso.DatosProceso(False)
        End Get
    End Property

    Public Overrides ReadOnly Property MiProceso() As cProceso
        Get
            If MiCatalogProceso Is Nothing Then Return Nothing
            Return MiCatalogProceso.MiProceso
        End Get
    End Property

    ''' <summary>
    ''' The datum is looked up first in the process data, then in this form's own data, and
    ''' otherwise created. The lookup uses aCampo.Nombre, but the datum is stored under
    ''' aDato.Nombre.
    ''' </summary>
    Public Overrides Function CargaDatoDelFormulario(ByRef aCampo As cCatalogProcesoCampo, ByVal AuxTipo As eTipoCampoformulario, _
                                                     ByVal aformulario As cCatalogFormulario) As cDatoProceso

        Try
            Dim aDato As cDatoProceso = Nothing
            If DatosProceso.Contains(aCampo.Nombre) Then
                'Anado el formulario
                aDato = DatosProceso(aCampo.Nombre)
                aDato.AddFormulario(Me, False)

                'Validamos la configuración de Lasformularios en el Dato proceso
                If TypeOf aDato Is cDatoProcesoFormulario And TypeOf aCampo Is cCatalogProcesoCampo_Formulario Then
                    Dim mDato As cDatoProcesoFormulario = aDato
                    Dim mCampoProcFormulario As cCatalogProcesoCampo_Formulario = aCampo

                    Dim oFormDatoParaFilas As cCatalogFormulario = mDato.DatoFormulario
                    Dim oFormDatoParacolumnas As cCatalogFormulario = mDato.DatoFormularioParaColumnas

                    ' An empty string stands for a missing sub-form. Example: a field configured
                    ' with "Lineas" and no column form matches a datum whose row form is "Lineas"
                    ' and which has no column form, so no update happens.
                    Dim aS1 As String = String.Empty
                    Dim aS2 As String = String.Empty
                    If oFormDatoParaFilas IsNot Nothing Then aS1 = oFormDatoParaFilas.Nombre
                    If oFormDatoParacolumnas IsNot Nothing Then aS2 = oFormDatoParacolumnas.Nombre

                    'Validamos que estén bien configuradas las filas/columnas y los formularios.
                    'Si no lo están las actualizamos
                    If mCampoProcFormulario.NombreFormulario <> aS1 _
                    Or mCampoProcFormulario.NombreFormularioColumnas <> aS2 Then
                        'Actualizamos filas
                        mDato.ActualizaFormularios(mCampoProcFormulario.NombreFormulario, mCampoProcFormulario.NombreFormularioColumnas, _
                                                   mCampoProcFormulario.LimiteRegistros, mCampoProcFormulario.MiFormulario.MiEsquemaXML)
                    End If

                End If
            ElseIf pDatosFormulario.Contains(aCampo.Nombre) Then
                aDato = pDatosFormulario(aCampo.Nombre)
            Else
                ' A datum the factory cannot build ends the call with Nothing, and nothing is
                ' added to either collection.
                aDato = cDatoProceso.GetApropiateDatoProceso(MiCom, AuxTipo, aCampo, aformulario)
                If aDato Is Nothing Then Return Nothing
                aDato.fColumnName = aCampo.ColumnName
                aDato.AddFormulario(Me, False)
            End If
            ' A reused datum may already be in one of the two collections. The Contains checks
            ' avoid the exception that Collection.Add raises on a duplicate key.
            If Not pDatosFormulario.Contains(aDato.Nombre) Then pDatosFormulario.Add(aDato, aDato.Nombre)
            If Not DatosProceso.Contains(aDato.Nombre) Then DatosProceso.Add(aDato, aDato.Nombre)
            Return aDato
        Catch ex As Exception
            TrataError(ex, "CargaDatoFormulario")

            Return Nothing
        End Try

    End Function
    Public Function CargarDatosDelformularioXDatosProceso(ByVal ID As String) As Boolean

        Try

            ' The structure is loaded only if loading has not gone past Fase1. The argument tells
            ' whether this form is itself a conditional form.
            If EstadoDecarga <= eEstadoDeCargaDelFormulario.Fase1_Cargada Then
                CargarEstructuraFormulario(SoyFormularioCondicionalDe IsNot Nothing)
            End If

            ' When a conditional form exists, the whole load is handed to it and this form's phase
            ' and record id are left unchanged.
            If FormularioCondicional IsNot Nothing Then Return CType(FormularioCondicional, cCatalogFormulario_Proceso).CargarDatosDelformularioXDatosProceso(ID)

            'cargamos los datos de las tablas adicionales
            If Uniones.Count > 0 Then Me.CargarDatosDelformularioXId(ID, True)

            'Recargar los datos proceso sobre los campos del formulario
            For Each aDato As cDatoProceso In DatosFormulario
                If DatosProceso.Contains(aDato.Nombre) Then
                    Dim aDatoProceso As cDatoProceso = DatosProceso(aDato.Nombre)
                End If
                ' Clearing the change mark after loading keeps loaded values from being treated as
                ' user edits.
                aDato.DesMarcar_HaCambiado()
            Next

            'Running
            EstadoDecarga = eEstadoDeCargaDelFormulario.Fase4_CargaDeDatos
            IdRegistroDatos = ID

            ' Re-evaluating the condition after the data are present can create a conditional
            ' form, which is then loaded with the same record id.
            ActualizarFormularioCondicional(True)
            If FormularioCondicional IsNot Nothing Then Return CType(FormularioCondicional, cCatalogFormulario_Proceso).CargarDatosDelformularioXDatosProceso(ID)

            Return True
        Catch ex As Exception
            TrataError(ex, "CargaDatoFormulario")
            Return False
        End Try

    End Function
    Public Overrides Property MiCatalogProceso() As cCatalogProceso
        Get
            Return pCatalogProceso
        End Get
        Set(ByVal value As cCatalogProceso)
            pCatalogProceso = value
            If pCatalogProceso Is Nothing Then Return
            If pCatalogProceso.MiProceso Is Nothing Then Return
            ' The record id changes only when both the catalog and its process exist; otherwise
            ' the previous value remains.
            IdRegistroDatos = pCatalogProceso.MiProceso.AgendaId
        End Set
    End Property

    Protected Overrides Function pCargarFormularioCondicional(ByVal NombreFormularioCondicional) As Boolean
        Try

            'COmprobamos que no hayun bucle infinito
            If EsFormularioRedundante(NombreFormularioCondicional) Then Return False

            'Cargamos formularios de forma recurrente
            FormularioCondicional = New cCatalogFormulario_Proceso(MiCom)

            ' Assigning the shared catalog runs the setter, which also gives the child the
            ' agenda's record id.
            CType(FormularioCondicional, cCatalogFormulario_Proceso).MiCatalogProceso = MiCatalogProceso

            'El form condicional sabe quien es su padre
            FormularioCondicional.SoyFormularioCondicionalDe = Me

            ' The child's load flags follow the parent's phase. Example: a parent at Fase3 with
            ' record id "42" passes True for both the structure flag and the data flag. A failed
            ' load drops the child, but the method still returns True.
            If Not FormularioCondicional.LoadXNombre(NombreFormularioCondicional, _
                                               MiEsquemaXML, _
                                               EstadoDecarga > eEstadoDeCargaDelFormulario.Fase1_Cargada, _
                                               EstadoDecarga >= eEstadoDeCargaDelFormulario.Fase3_CamposListadosCargados And IdRegistroDatos <> "", _
                                               IdRegistroDatos, IdRegistroDatosPadre, True) Then FormularioCondicional = Nothing

            Return True
        Catch ex As Exception
            TrataError(ex, "pCargarFormularioCondicional")
            FormularioCondicional = Nothing
            Return False
        End Try
    End Function

    Public Function GetDatos2Compare() As Collection

        Try
            ' Each link from the catalog to the process and then to its phase is checked, and
            ' Nothing is returned at the first one missing.
            If pCatalogProceso Is Nothing Then Return Nothing
            If pCatalogProceso.MiProceso Is Nothing Then Return Nothing

            Dim aProceso As cProceso = pCatalogProceso.MiProceso

            If aProceso.CatalogFase Is Nothing Then Return Nothing

            Return aProceso.CatalogFase.DatosComparacion

        Catch ex As Exception
            TrataError(ex, "GetDatos2Compare")
            Return Nothing
        End Try

    End Function

End Class
