Namespace _Comunes
    ''' <summary>
    ''' Entrada de la traza de depuración de la base de datos: el texto ejecutado (SQL o script),
    ''' de qué parte del código viene, el error si lo hubo y lo que tardó.
    ''' </summary>
    <Serializable()> Public Class CDebugItem
        ''' <summary>Parte del código que origina la entrada (cada nombre que usan las llamadas).</summary>
        Public Enum eTipoCodigo
            ''' <summary>
            ''' NoDefinido is the default of Tipo for an entry whose caller names no part of the
            ''' code. No member has an explicit value, so each member's number is its position in
            ''' the list. Inserting or reordering members changes the numbers of every member after
            ''' it, and so the meaning of stored or serialized entries.
            ''' </summary>
            NoDefinido
            rectificar_registros
            Temporal
            CriticalPoint
            SELECT_TABLA
            CONSULTA
            Formulario
            Evento
            Funcion_FullMsg
            springrs
            CalculoSQL
            CatalogoProcesoGuardar
            SoloAdministradorConFlag
            DML
            SoloValoresAUsuarioConFlag
            CodigoNecesario
            Procedimiento
            BaseDatos_SELECT
            Agenda
            ValidadorFormularioAntesDeEliminar
            ''' <summary>
            ''' Select is a reserved word in Visual Basic, so it needs brackets to be used as a
            ''' member name, as Error does further down.
            ''' </summary>
            [Select]
            Bd
            Prog
            Select6
            Interno
            Normal
            versioncf
            BaseSistema
            CampoCalculadoEnPuestoCliente
            cCatalogFormularioElementoDiseno
            I
            cEnDesarrollo
            SelectSql
            IndefinidoDependeDelContexto
            Proc_Fichero
            Calculo_Local
            tCDChistoria_22
            cDiagrama
            desarrollo
            FrameWork
            Inf_fc_general_Bloque_General
            SOLVETRABase
            Updates
            UserInterface
            SQLAdmin
            CodigoDeNegocio
            Seleccion_Registros
            ProcedimientoAlmacenado
            DatosPreCargados
            AjusteSistema
            NEWOptionSave
            CodigoDisenio
            NoHayCodigo
            model_class
            DB
            Query
            TraduccionNO
            Codigo_Validador
            Formulario_InformacionCalculada_PreEvaluate
            Formulario_Pre_Incarga_Datos
            cQueryGen
            CatalogFormularioDiseñoEnHTML
            ObtenerTextoItemXValor
            Boton_Win
            Calculo
            CodigoAux
            CodigoProgramador
            SolvetraCommand
            QueryAlEditarUnRegistroDeUnFormulario
            CodigoSinClasificar
            DataAcces
            [Error]
            MesaDeTrabajo
            CodigoFichero
            Rol
            QueryUpdate
            ErrorCompilacion
            Area
            AreaTipo
            iScript
            SelectComportamiento
            EjecucionCalculoTablaOcultaConfigurada_SQL
            Otros
            CargaDatosForm
            Calculo_Post_Modificar
            Form
            SQLCustom
            SQLdml
            load2_BD_CatalogFormularioTipoDatos
            Modelo
            sinCodificar
            SistemaReservado
            cCatalogPro
            config
            CodigoSQL
            CampoFormLoadDesign
            EXEC
            Cliente
            InfrPWCom
            CodigoDB
            SecuritySessions
            Sql
            ClaseInterface
            CapaBD
            Ninguno
            Programador
            compatibilidad
            Select4
            leer_registros
            Insert
            Propiedad
            VerificarExistePermaValor
            cmeRepositorios
            BaseDatos_UPDATE
            QueryBasica
            Campo
            PreDeleteCP
        End Enum
        ''' <summary>Lenguaje del texto de la entrada.</summary>
        Public Enum eTipoLenguaje
            ''' <summary>
            ''' SQL comes first, so it is 0 and the value Lenguaje starts with.
            ''' </summary>
            SQL
            Javascript
        End Enum
        ''' <summary>
        ''' The executed text goes last in ToString, after the timing, so a long statement does not
        ''' push the other fields out of view.
        ''' </summary>
        Public Texto As String = String.Empty
        Public Tipo As eTipoCodigo = eTipoCodigo.NoDefinido
        ''' <summary>
        ''' Info is free text about the origin of the entry; ToString writes it right after the
        ''' bracketed Tipo.
        ''' </summary>
        Public Info As String = String.Empty
        Public Lenguaje As eTipoLenguaje = eTipoLenguaje.SQL
        ''' <summary>Mensaje de error (vacío si no lo hubo).</summary>
        Public Err As String = String.Empty
        ''' <summary>Milisegundos que tardó.</summary>
        Public Mseg As Integer = 0
        ''' <summary>
        ''' The initializer runs when the object is created, before the constructor body. So Fecha
        ''' marks the moment the entry was made, not the end of the execution timed in Mseg.
        ''' </summary>
        Public Fecha As Date = Date.Now

        ''' <summary>
        ''' The constructor sets only these three fields. Lenguaje stays SQL, Err stays empty and
        ''' Mseg stays 0 until the caller assigns them.
        ''' </summary>
        Public Sub New(ByVal aTexto As String, ByVal aTipo As eTipoCodigo, ByVal aInfo As String)
            Texto = aTexto
            Tipo = aTipo
            Info = aInfo
        End Sub
        Public Overrides Function ToString() As String
            ' Example: Fecha 10:15:02.123, Tipo DML, Info "cLogin", Mseg 12 and Texto "DELETE FROM
            ' T" give "10:15:02.123 [DML] cLogin (12 ms) DELETE FROM T". The ERROR suffix is added
            ' only when Err is not empty, and an Err of Nothing compares equal to String.Empty, so
            ' it adds no suffix either.
            Return Fecha.ToString("HH:mm:ss.fff") & " [" & Tipo.ToString & "] " & Info & " (" & Mseg.ToString & " ms) " & Texto & If(Err = String.Empty, String.Empty, " ERROR: " & Err)
        End Function
    End Class
End Namespace
