' Represents a developer account as a special kind of employee loaded from the SYS_DESARROLLADOR
' table. It also defines a fixed default developer and a holder for per-user preferences. The
' developer loaders each build a one-row query and pass the result to LoadXRow, which fills the
' inherited employee fields, blanks the organisational ones, then creates and loads a
' cPreferenciasDeUsuario keyed by the same DNI. The employee interface is answered with empty
' collections, Nothing or fixed results, so a developer has no area, post, subordinates or
' favourites. cPreferenciasDeUsuario reads key/value rows from USUARIO_PREF and writes changes
' back as an update followed by an insert.
#Region " Imports "

Imports _Comunes.CReports
Imports _Comunes


#End Region

''' <summary>
''' Overrides the employee members that depend on the organisational structure, so code expecting a
''' cEmpleado gets empty or neutral answers for a developer.
''' </summary>
<Serializable()> _
Public Class cDesarrollador
    Inherits cEmpleado

#Region " Atributos "

    Public HerramientasDeDesarrolloVisibles = False

#End Region

#Region " Constructores "

    Public Sub New(ByVal aCom As cComunArea)
        MyBase.New(aCom)
    End Sub

#End Region

#Region " Propiedades "

    ''' <summary>
    ''' Returns Nothing whatever ForzarRefresco is, so callers must handle a null post.
    ''' </summary>
    Public Overrides ReadOnly Property Puesto(Optional ByVal ForzarRefresco As Boolean = False) As cPuesto
        Get
            Return Nothing
        End Get
    End Property

#End Region

#Region " Métodos públicos "

    ''' <summary>
    ''' Despite its name, this looks the developer up by the CODIGO column, not by ID. It also
    ''' selects HABILITADO, so LoadXRow can read it from the row. On an exception the error goes to
    ''' TrataError and the function returns the default False.
    ''' </summary>
    Public Overrides Function LoadXContrato(ByVal aCodigo As String) As Boolean
        Try
            Dim xSel As cSelect_ = BaseDatos.Select_ListOfColumnXId("SYS_DESARROLLADOR", -1, _
                                                                    "ID,CODIGO,NOMBRE,HABILITADO", _
                                                                    "CODIGO", aCodigo, _
                                                                    cQueryGen.eTipoDato.CHARACTER, _
                                                                    -1, CDebugItem.eTipoCodigo.DataAcces, DbgInfo("LoadXContrato", aCodigo))
            Return Me.LoadXRow(xSel)
        Catch ex As Exception
            TrataError(ex, "LoadXContrato[" + aCodigo + "]")
        End Try
    End Function

    Public Overridable Function LoadXUsuarioPassword(ByVal aCodigo As String, ByVal aPassword As String) As Boolean
        Try
            Dim xParamCod As New cQueryGen.cParam("PCOD", aCodigo, cQueryGen.eTipoDato.CHARACTER)
            Dim xParamPss As New cQueryGen.cParam("PPss", aPassword, cQueryGen.eTipoDato.CHARACTER)
            Dim xQG As cQueryGen = BaseDatos.NewQueryGenerator
            xQG.Table = "SYS_DESARROLLADOR"
            xQG.Parameters.Add(xParamCod)
            xQG.Parameters.Add(xParamPss)
            xQG.Columnas = cQueryGen._Str2ListOfColumns("ID,CODIGO,NOMBRE")
            xQG.WhereCondition.Booleancond = cQueryGen.eBooleanCond.LogicalAnd
            xQG.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("CODIGO"), cQueryGen.eTipoCond.Igual, New cQueryGen.cExpParameter(xParamCod)))
            Dim xExpFuncion As New cQueryGen.cExpFuncion("PWDCOMPARE")
            xExpFuncion.ParametrosDeFuncion.Add(New cQueryGen.cExpParameter(xParamPss))
            xExpFuncion.ParametrosDeFuncion.Add(New cQueryGen.cExpCol("PASSWORD"))
            ' PWDCOMPARE yields 1 on a match, so the function result is compared with the literal
            ' 1.
            xQG.WhereCondition.Condiciones.Add(New cQueryGen.cCond(xExpFuncion, cQueryGen.eTipoCond.Igual, New cQueryGen.cExp("1")))
            xQG.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("HABILITADO=1"))
            ' Only the method name is passed to DbgInfo, so neither the code nor the password ends
            ' up in the debug information.
            xQG.DbgInfo = DbgInfo("LoadXUsuarioPassword")
            xQG.DbgTipo = CDebugItem.eTipoCodigo.SecuritySessions
            Dim xSel As cSelect_ = xQG.Build_And_Execute_Select
            Return Me.LoadXRow(xSel)
        Catch ex As Exception
            ' An exception is handed to TrataError and the function returns the default False.
            TrataError(ex, "LoadXUsuarioPassword")
        End Try
    End Function

    ''' <summary>
    ''' Works like the password login without the password test: it matches CODIGO and requires
    ''' HABILITADO = 1, so disabled developers are not found here, unlike LoadXContrato.
    ''' </summary>
    Public Overridable Function LoadXAlias(ByVal aCodigo As String) As Boolean
        Try
            Dim xParamCod As New cQueryGen.cParam("PCOD", aCodigo, cQueryGen.eTipoDato.CHARACTER)
            Dim xQG As cQueryGen = BaseDatos.NewQueryGenerator
            xQG.Table = "SYS_DESARROLLADOR"
            xQG.Parameters.Add(xParamCod)
            xQG.Columnas = cQueryGen._Str2ListOfColumns("ID,CODIGO,NOMBRE")
            xQG.WhereCondition.Booleancond = cQueryGen.eBooleanCond.LogicalAnd
            xQG.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("CODIGO"), cQueryGen.eTipoCond.Igual, New cQueryGen.cExpParameter(xParamCod)))
            xQG.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("HABILITADO=1"))
            xQG.DbgInfo = DbgInfo("LoadXAlias", aCodigo)
            xQG.DbgTipo = CDebugItem.eTipoCodigo.DataAcces
            Dim xSel As cSelect_ = xQG.Build_And_Execute_Select
            Return Me.LoadXRow(xSel)
        Catch ex As Exception
            TrataError(ex, "LoadXAlias")
        End Try
    End Function

    ''' <summary>
    ''' Reads only the current row; an empty result returns False and leaves the object unchanged.
    ''' ID becomes both IDContrato and DNI, so preferences are keyed by the developer ID. Area,
    ''' company and post are blanked and the language is fixed to "es".
    ''' </summary>
    Public Overrides Function LoadXRow(ByRef Sel As cSelect_) As Boolean
        If Sel.EOF Then Return False
        Me.IDContrato = Sel.Campo("ID").ToString
        Me.DNI = Me.IDContrato
        Me.NbAlias = Sel.Campo("CODIGO").ToString
        Me.Nombre = Sel.Campo("NOMBRE").ToString
        Me.Habilitado = True
        Me.Apellidos = String.Empty
        Me.FEntrada = New cALVAVEXFecha
        Me.FBaja = New cALVAVEXFecha
        Me.IDArea = String.Empty
        Me.NbArea = String.Empty
        Me.IdEmpresa = String.Empty
        Me.NBEmpresa = String.Empty
        Me.IdPuesto = String.Empty
        Me.NbPuesto = String.Empty
        ' LoadXAlias and LoadXUsuarioPassword do not select HABILITADO, so the value is taken from
        ' the row only when the column exists there.
        Me.Habilitado = Sel.CampoBoolSiExiste("HABILITADO", True, False)
        Me.Idioma = "es"
        ' Must come after the DNI assignment, because the preferences object copies IDContrato and
        ' DNI in its constructor. Its loader applies CInt to that DNI, so a non-numeric ID raises
        ' an error inside it; the False it then returns is ignored here.
        Me.PreferenciasDeUsuario = New cPreferenciasDeUsuario(Me)
        Me.PreferenciasDeUsuario.Cargar_Preferencias_de_usuario()
        Return True
    End Function

    ''' <summary>
    ''' DNI lookups go through the code lookup, so the argument is compared against CODIGO.
    ''' </summary>
    Public Overrides Function LoadXDNI(ByVal aCodigo As String) As Boolean
        Return Me.LoadXContrato(aCodigo)
    End Function

#End Region

#Region " Interface de EMPLEADOS "

    ''' <summary>
    ''' Developers belong to no area, so callers get Nothing.
    ''' </summary>
    Public Overrides ReadOnly Property AreaEmpleado() As cArea
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Returns a new empty collection on each call, so callers can iterate without a null check,
    ''' and anything they add to it is not kept.
    ''' </summary>
    Public Overrides ReadOnly Property AreasResponsable() As Microsoft.VisualBasic.Collection
        Get
            Return New Microsoft.VisualBasic.Collection
        End Get
    End Property

    Public Overrides ReadOnly Property AreasDependientes(Optional ByVal SoloInmediatas As Boolean = False) As Microsoft.VisualBasic.Collection
        Get
            Return New Microsoft.VisualBasic.Collection
        End Get
    End Property

    ''' <summary>
    ''' Lista de empleados dependientes Inmediatos o a Toda su estructura Organizativa Inferior (SoloInmediatas)
    ''' </summary>
    Public Overrides ReadOnly Property Str_EmpleadosDependientes(Optional ByVal SoloInmediatos As Boolean = False) As String
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Returns the collection it receives unchanged, so a recursive walk through a developer adds
    ''' no subordinates.
    ''' </summary>
    Protected Overrides Function pAddEmpleadosDependientes_Recursiva(ByRef YaIncluidos As Microsoft.VisualBasic.Collection) As Microsoft.VisualBasic.Collection
        Return YaIncluidos
    End Function

    Public Overrides ReadOnly Property EmpleadosDelegados(Optional ByVal ForzarRefresco As Boolean = False) As Microsoft.VisualBasic.Collection
        Get
            Return New Microsoft.VisualBasic.Collection
        End Get
    End Property

    Public Overrides ReadOnly Property EmpleadosDependientes(Optional ByVal SoloInmediatos As Boolean = False, _
                                                             Optional ByVal ForzarRefresco As Boolean = False, _
                                                             Optional ByVal IncluirDelegados As Boolean = True) _
                                         As Microsoft.VisualBasic.Collection
        Get
            Return New Microsoft.VisualBasic.Collection
        End Get
    End Property

    ''' <summary>
    ''' LoadXRow blanks Apellidos, so the full name is just Nombre.
    ''' </summary>
    Public Overrides ReadOnly Property NombreCompleto() As String
        Get
            Return Me.Nombre
        End Get
    End Property

    ''' <summary>
    ''' The active status follows the enabled flag set by LoadXRow.
    ''' </summary>
    Public Overrides ReadOnly Property Activo() As Boolean
        Get
            Return Me.Habilitado
        End Get
    End Property

    Public Overrides Function Leer_Favoritos(Optional ByVal IncluirBajas As Boolean = True) As Microsoft.VisualBasic.Collection
        Try
            Return New Microsoft.VisualBasic.Collection
        Catch ex As Exception
            TrataError(ex, "Leer_Favoritos")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Nothing is stored, so a later Leer_Favoritos still returns an empty collection.
    ''' </summary>
    Public Overrides Function AgregarAFavoritos(ByVal IdContratoFavorito As String) As Boolean
        Return True 'Emula que todo ha ido bien 
    End Function

    ''' <summary>
    ''' Declared without a return type, so it returns Object and the True is boxed.
    ''' </summary>
    Public Overrides Function SacarDeFavoritos(ByVal IdContratoFavorito As String)
        Try
            Return True 'Emula que todo ha ido bien
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Overrides ReadOnly Property GruposContrato(Optional ByVal ForzarRefresco As Boolean = False) As Collection
        Get
            Return New Microsoft.VisualBasic.Collection
        End Get
    End Property

#End Region

End Class

#Region " cBoss POR DEFECTO "

''' <summary>
''' A fixed placeholder developer that never queries SYS_DESARROLLADOR: its constructor sets every
''' field and all five loaders report success.
''' </summary>
<Serializable()> _
Public Class cDesarrolladorXDefecto
    Inherits cDesarrollador

    Public Sub New(ByVal aCom As cComunArea)
        MyBase.New(aCom)
        ' The ID -1 is copied into DNI, so any preference read or write for this developer uses
        ' DNI -1.
        Me.IDContrato = -1
        Me.DNI = Me.IDContrato
        Me.NbAlias = "DEFDES"
        Me.Nombre = "DEFDES"
        Me.Habilitado = True
        Me.Apellidos = String.Empty
        ' Entry is the current moment and leave is a hundred years later.
        Me.FEntrada = New cALVAVEXFecha(Date.Now)
        Me.FBaja = New cALVAVEXFecha(Date.Now.AddYears(100))
        Me.IDArea = String.Empty
        Me.NbArea = String.Empty
        Me.IdEmpresa = String.Empty
        Me.NBEmpresa = String.Empty
        Me.IdPuesto = String.Empty
        Me.NbPuesto = String.Empty
        Me.Habilitado = True
        Me.Idioma = "es"
        ' The preferences are created but never loaded, so their fields keep their defaults (False
        ' for flags, Nothing for the language) until they are set.
        Me.PreferenciasDeUsuario = New cPreferenciasDeUsuario(Me)
    End Sub

    ''' <summary>
    ''' Returns True without a query, whatever code is passed, and keeps the constructor's values.
    ''' </summary>
    Public Overrides Function LoadXContrato(ByVal aCodigo As String) As Boolean
        Return True
    End Function

    Public Overrides Function LoadXUsuarioPassword(ByVal aCodigo As String, ByVal aPassword As String) As Boolean
        Return True
    End Function

    Public Overrides Function LoadXAlias(ByVal aCodigo As String) As Boolean
        Return True
    End Function

    Public Overrides Function LoadXRow(ByRef Sel As _Comunes.cSelect_) As Boolean
        Return True
    End Function

    Public Overrides Function LoadXDNI(ByVal aCodigo As String) As Boolean
        Return True
    End Function
End Class

#End Region

#Region " Preferencias de usuario "

''' <summary>
''' Holds one employee's interface preferences in memory and mirrors changes into USUARIO_PREF rows
''' keyed by DNI and key.
''' </summary>
<Serializable()> _
Public Class cPreferenciasDeUsuario
    Inherits cClaseBaseConCCom

    ''' <summary>
    ''' Each key name equals its value. Keys read from the database are upper-cased and trimmed
    ''' before being compared with these, while pCambiar_Preferencia stores keys in lower case.
    ''' </summary>
    Public Const PREF_DESPLEGAR_BIFURCACIONES As String = "PREF_DESPLEGAR_BIFURCACIONES"
    Public Const PREF_USR_IDIOMA As String = "PREF_USR_IDIOMA"
    Public Const PREF_MENUFACIL_INICIO As String = "PREF_MENUFACIL_INICIO"

#Region " Atributos "

    ''' <summary>
    ''' A snapshot of the employee's identifiers taken at construction; later changes to the
    ''' employee are not seen here.
    ''' </summary>
    Protected pContrato As String
    Protected pDNI As String
    Protected pref_MenuFacilMostrarAlInicio As Boolean
    Protected pref_Idioma As String
    Protected pref_NoLegible As Boolean 'En = True, significa que el empleado es un empleado creado antes de la version 4901 y no puede actualizarse con Cambiar_Preferencia()
    Protected Pref_DesplegarBifurcaciones As Boolean

    Public Sub New(ByVal aEmpleado As cEmpleado)
        MyBase.New(aEmpleado.MiCom)
        pContrato = aEmpleado.IDContrato
        pDNI = aEmpleado.DNI
    End Sub

#End Region

    Function Cargar_Preferencias_de_usuario() As Boolean
        Try
            Dim xSel As cSelect_ = Nothing
            Dim xClave As String = String.Empty
            ' If the USUARIO_PREF table is missing, the preferences keep their defaults and
            ' pref_NoLegible blocks every later database write, yet the load still returns True.
            If Not MiCom.DataModel.Existe("USUARIO_PREF") Then
                pref_NoLegible = True
                Return True 'En realidad no ha ido bien
            End If
            ' Fetches every CLAVE/VALOR row for this DNI. CInt raises an error for a non-numeric
            ' DNI, which lands in the catch and returns False.
            xSel = BaseDatos.Select_ListOfColumnXId("USUARIO_PREF", -1, _
                                                    "CLAVE,VALOR", _
                                                    "DNI", CInt(pDNI), _
                                                    cQueryGen.eTipoDato.NUMERIC, -1, _
                                                    CDebugItem.eTipoCodigo.UserInterface, DbgInfo("Cargar_Preferencias_de_usuario"))
            While Not xSel.EOF
                ' Column 0 holds the key. Normalising lets a stored "pref_usr_idioma " match
                ' PREF_USR_IDIOMA. Unknown keys are ignored, and a repeated key overwrites the
                ' earlier value.
                xClave = xSel.Campo(0).ToString.ToUpper.Trim
                Select Case xClave
                    Case PREF_DESPLEGAR_BIFURCACIONES
                        ' The current setting is passed as the fallback for the value in column 1.
                        Me.Pref_DesplegarBifurcaciones = xSel.CampoBoolSiExiste(1, Me.Pref_DesplegarBifurcaciones)
                    Case PREF_USR_IDIOMA
                        Me.pref_Idioma = xSel.CampoSiExiste(1, Me.pref_Idioma)
                    Case PREF_MENUFACIL_INICIO
                        Me.pref_MenuFacilMostrarAlInicio = xSel.CampoBoolSiExiste(1, Me.pref_MenuFacilMostrarAlInicio)
                End Select
                xSel.MoveNext()
            End While
            Return True
        Catch ex As Exception
            TrataError(ex, "Cargar_Preferencias")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Normalises the value to the stored form for its key, updates the in-memory field, then
    ''' persists it. Booleans become "1" or "0", and the language is lower-cased and trimmed, so "
    ''' ES" becomes "es". An unknown key exits before anything is changed or written.
    ''' </summary>
    Public Sub Cambiar_Preferencia(ByVal clave As String, ByVal valor As String)
        Try
            Dim xClavori As String = (clave).ToUpper.Trim
            Select Case xClavori
                Case PREF_DESPLEGAR_BIFURCACIONES
                    ' Str2Bool receives the current setting as its fallback.
                    Me.Pref_DesplegarBifurcaciones = cUtilCadena.Str2Bool(valor, Me.Pref_DesplegarBifurcaciones)
                    valor = IIf(Me.Pref_DesplegarBifurcaciones, "1", "0")
                Case PREF_USR_IDIOMA
                    valor = valor.ToLower.Trim
                    Me.pref_Idioma = valor
                Case PREF_MENUFACIL_INICIO
                    Me.pref_MenuFacilMostrarAlInicio = cUtilCadena.Str2Bool(valor, Me.pref_MenuFacilMostrarAlInicio)
                    valor = IIf(Me.pref_MenuFacilMostrarAlInicio, "1", "0")
                Case Else
                    Exit Sub
            End Select
            ' The key is passed as received; pCambiar_Preferencia lower-cases and trims it itself.
            Me.pCambiar_Preferencia(clave, valor)
        Catch ex As Exception
            TrataError(ex, "Cambiar_Preferencia")
        End Try
    End Sub

    '#Disable Warning CPPII_090201  Indica que no hay que llamar a esta función si la dB es de otro empleado
    Protected Sub pCambiar_Preferencia(ByVal clave As String, ByVal valor As String)
        ' Queues two statements in one cQuerySet and runs them together. The first updates VALOR
        ' on the row matching this DNI and key; the second inserts a row with the DNI, key and
        ' value.
        Try
            ' Keys are stored in lower case, and the update compares LOWER(CLAVE) with this value,
            ' so a row whose key is stored in any case still matches.
            clave = clave.ToLower.Trim
            ' Set when USUARIO_PREF was missing at load time. The in-memory value has already
            ' changed; only the database write is skipped.
            If Me.pref_NoLegible Then Exit Sub
            Dim xQS As New cQuerySet
            Dim xQG As cQueryGen = BaseDatos.NewQueryGenerator
            xQG.TipoOperacion = cQueryGen.eTipoOperacion.UpdateSet
            xQG.Table = "USUARIO_PREF"
            xQG.Values.Add(New cQueryGen.cParam2Insert("PVALOR", valor, cQueryGen.eTipoDato.CHARACTER, "VALOR"))
            Dim xParamDNI As New cQueryGen.cParam("PDNI", CInt(Me.pDNI), cQueryGen.eTipoDato.NUMERIC)
            xQG.Parameters.Add(xParamDNI)
            xQG.WhereCondition.Condiciones.Add(New cQueryGen.cCond(New cQueryGen.cExpCol("DNI"), cQueryGen.eTipoCond.Igual, New cQueryGen.cExpParameter(xParamDNI)))
            Dim xParamClave As New cQueryGen.cParam("PCLAVE", clave, cQueryGen.eTipoDato.CHARACTER)
            xQG.Parameters.Add(xParamClave)
            Dim xExp As New cQueryGen.cExpFuncion("LOWER", "CLAVE")
            xQG.WhereCondition.Condiciones.Add(New cQueryGen.cCond(xExp, cQueryGen.eTipoCond.Igual, New cQueryGen.cExpParameter(xParamClave)))
            xQG.DbgInfo = DbgInfo("pCambiar_Preferencia")
            xQG.DbgTipo = CDebugItem.eTipoCodigo.UserInterface
            xQS.Add(xQG)
            xQG = BaseDatos.NewQueryGenerator
            xQG.TipoOperacion = cQueryGen.eTipoOperacion.InsertValues
            xQG.Table = "USUARIO_PREF"
            xQG.Values.Add(New cQueryGen.cParam2Insert("PDNI", CInt(Me.pDNI), cQueryGen.eTipoDato.NUMERIC, "DNI"))
            xQG.Values.Add(New cQueryGen.cParam2Insert("PCLAVE", clave, cQueryGen.eTipoDato.CHARACTER, "CLAVE"))
            xQG.Values.Add(New cQueryGen.cParam2Insert("PVALOR", valor, cQueryGen.eTipoDato.CHARACTER, "VALOR"))
            xQG.DbgInfo = DbgInfo("pCambiar_Preferencia")
            xQG.DbgTipo = CDebugItem.eTipoCodigo.UserInterface
            xQS.Add(xQG)
            xQS.Build_And_Execute(BaseDatos) 'puede no devolver true si falla el update, que siempre falla 1º vez
        Catch ex As Exception
        End Try
    End Sub
    '#Enable Warning CPPII_090201

    Public Property DesplegarBifurcaciones() As Boolean
        Get
            Return Me.Pref_DesplegarBifurcaciones
        End Get
        Set(ByVal value As Boolean)
            ' Writes only on a real change. The field is set first, then Cambiar_Preferencia
            ' parses the "1"/"0" string back to the same value before storing it.
            If value <> Me.Pref_DesplegarBifurcaciones Then
                Me.Pref_DesplegarBifurcaciones = value
                Me.Cambiar_Preferencia(PREF_DESPLEGAR_BIFURCACIONES, IIf(value, "1", "0"))
            End If
        End Set
    End Property

    Public Property MenuFacilMostrarAlInicio() As Boolean
        Get
            Return Me.pref_MenuFacilMostrarAlInicio
        End Get
        Set(ByVal value As Boolean)
            ' Same change-only write as DesplegarBifurcaciones, under the key
            ' PREF_MENUFACIL_INICIO.
            If value <> Me.pref_MenuFacilMostrarAlInicio Then
                Me.pref_MenuFacilMostrarAlInicio = value
                Me.Cambiar_Preferencia(PREF_MENUFACIL_INICIO, IIf(value, "1", "0"))
            End If
        End Set
    End Property

End Class

#End Region
