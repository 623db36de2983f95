Option Strict Off
Option Explicit On

Imports System.Xml
Imports _Comunes

<Serializable()>
Public Class cPrimerVistazo
    Inherits cClaseBaseConCCom

    Protected Const FORMULARIOPRINCIPAL As String = "PanelControl.General"

    ''' <summary>
    ''' Single-letter prefixes put in front of an item id to form its key; in this class only the
    ''' folder prefix ("C" &amp; Id) and the list-element prefix ("A" &amp; Id) are applied.
    ''' </summary>
    Public Const PREFIJO_CARPETA As String = "C"
    Public Const PREFIJO_ELEMENTO_LISTA As String = "A"
    Public Const PREFIJO_ELEMENTO_GROUP As String = "G"
    Public Const PREFIJO_ELEMENTO_VACIO As String = "V"
    Public Const PREFIJO_BUSQUEDA As String = "B"
    Public Const PREFIJO_FECHA_ATRASADA As String = "D"
    Public Const PREFIJO_CARPETA_SISTEMA As String = "E"
    Public Const PREFIJO_ELEMENTO_SISTEMA As String = "F"
    Public Const PREFIJO_RECURSO_CLIENTE As String = "R"
    Public Const PREFIJO_RECURSO_PROYECTO As String = "H"
    Public Const PREFIJO_RECURSO_PROYECTO_RECIENTE As String = "I"
    Public Const PREFIJO_RECURSO_PROYECTO_OPORTUNIDADES As String = "J"


    ''' <summary>
    ''' Fixed keys; the root key "C1" has the same form as a folder key built with PREFIJO_CARPETA.
    ''' </summary>
    Public Const CLAVE_CARPETA_RAIZ As String = "C1"
    Public Const CLAVE_CARPETA_RRHH As String = "S-1"
    Public Const CLAVE_CARPETA_RETRASOS As String = "S-2"
    Public Const CLAVE_CARPETA_MIS_OPORTUNIDADES As String = "S-3"
    Public Const CLAVE_CARPETA_MIS_OPORTUNIDADES_ENCURSO As String = "S-4"
    Public Const CLAVE_CARPETA_MIS_OPORTUNIDADES_ACEPTADAS As String = "S-5"
    Public Const CLAVE_CARPETA_MIS_OPORTUNIDADES_RECHAZADAS As String = "S-6"
    Public Const CLAVE_CARPETA_MIS_OPORTUNIDADES_APLAZADAS As String = "S-7"
    Public Const CLAVE_CARPETA_MIS_OPORTUNIDADES_VACIO As String = "S-8"
    Public Const CLAVE_CARPETA_RECURSOS_TODOS As String = "S-9"
    Public Const CLAVE_CARPETA_RECURSOS_RECIENTES As String = "S-10"
    Public Const CLAVE_CARPETA_PANEL_CONTROL As String = "S-11"

    Public Const CLAVE_SINLEER As String = "A1"
    Public Const CLAVE_ATRIBUTO_RRHH_PENDIENTES As String = "I-1"
    Public Const CLAVE_ATRIBUTO_RRHH_ENCURSO As String = "I-2"

    Public Const PIPE As String = "|"
    Public Const PIPE2 As String = "¥"
    Public Const IDENTIFICADOR_SELECTOR_CON_ICONO As String = "¤"

    ''' <summary>
    ''' Top-level items of the loaded tree, keyed by Key; Nothing until CargarPrimervistazo runs.
    ''' </summary>
    Protected pBaseItems As Collection
    Protected pTodosLosItems As Collection
    Protected pItemsAutorizados As String
    Protected pIdRepositorio As String

    ''' <summary>
    ''' Employee whose DNI and post drive every load query; a null value here makes
    ''' CargarPrimervistazo fail.
    ''' </summary>
    Protected pEmpleadoAlt As cEmpleado

    Sub New(ByRef Com As cComunArea)
        MyBase.New(Com)
        pBaseItems = Nothing
        pTodosLosItems = Nothing
        pItemsAutorizados = ""
        pIdRepositorio = ""
        pEmpleadoAlt = Nothing
        ' Defaults to the session's own employee, so a tree can be loaded without setting
        ' EmpleadoAlt first.
        pEmpleadoAlt = Com.MiEmpleadoObject
    End Sub

    Public Property IdRepositorio() As String
        Get
            Return pIdRepositorio
        End Get
        Set(ByVal Value As String)
            ' Only an id that MiCom can resolve to a repository is kept; anything else becomes
            ' empty, and the loaders then restrict rows to REPOSITORIO IS NULL.
            If MiCom.RepositorioXId(Value, Nothing) Is Nothing Then
                pIdRepositorio = String.Empty
            Else
                pIdRepositorio = Value
            End If
        End Set
    End Property

    Public Property EmpleadoAlt() As cEmpleado
        Get
            If pEmpleadoAlt Is Nothing Then
                Return Nothing
            Else
                Return pEmpleadoAlt
            End If
        End Get
        Set(ByVal Value As cEmpleado)
            'Si el Valor es nulo, nos cargamos el empleado alternativo
            If pEmpleadoAlt Is Nothing Then
                ' The first non-null value is taken as given.
                pEmpleadoAlt = Value
            Else
                If Value Is Nothing Then
                    ' A null value after the first one resets to the session's own employee, so
                    ' the field does not return to Nothing through this setter.
                    pEmpleadoAlt = MiCom.MiEmpleadoObject
                Else
                    ' The same DNI keeps the existing instance. The setter does not clear
                    ' pBaseItems, so a tree already loaded stays as it is until
                    ' CargarPrimervistazo is called again.
                    If pEmpleadoAlt.DNI <> Value.DNI Then
                        pEmpleadoAlt = Value
                    End If
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property BaseItems(Optional ByVal ForzarRefresco As Boolean = False) As Collection
        Get
            ' Lazy load through the shared MiCom area; later reads return the cached roots.
            If pBaseItems Is Nothing Then CargarPrimervistazo(MiCom)
            Return pBaseItems
        End Get
    End Property

    Public ReadOnly Property AllItems As Collection
        Get
            ' Builds a new collection on each read holding only the top-level items, keyed by Key;
            ' it stays empty if nothing has been loaded yet, because this property does not
            ' trigger a load.
            Dim ret As New Collection
            If pBaseItems Is Nothing Then
            Else
                For Each it As cPrimerVistazoItem In pBaseItems
                    If Not ret.Contains(it.Key) Then
                        ret.Add(it, it.Key)
                    End If
                Next
            End If
            Return ret
        End Get
    End Property

    Public Function FindItem(ByVal Id As String) As cPrimerVistazoItem
        ' Returns Nothing without loading, so callers must load the tree first.
        If pBaseItems Is Nothing Then Return Nothing
        If Id = "" Then Return Nothing
        ' Root folders are stored under their Key, so for a folder id "12" the key "C12" matches
        ' here directly.
        If pBaseItems.Contains(Id) Then
            Return CType(pBaseItems.Item(Id), cPrimerVistazoItem)
        Else
            Dim it As cPrimerVistazoItem
            ' Otherwise each top-level item searches its own subtree through Find, and the first
            ' hit wins.
            For Each it In pBaseItems
                it = it.Find(Id)
                If Not it Is Nothing Then Return it
            Next
            Return Nothing
        End If
    End Function


    Public Function FindCarpetaXId(ByVal aId As String) As cPrimerVistazoCarpeta
        ' Prepends the folder prefix, so aId "12" is looked up as "C12".
        Return CType(FindItem(PREFIJO_CARPETA & aId), cPrimerVistazoCarpeta)
    End Function

    Public Function FindAtributoXId(ByVal aId As String) As cPrimerVistazoAtributo
        Return CType(FindItem(PREFIJO_ELEMENTO_LISTA & aId), cPrimerVistazoAtributo)
    End Function


    ''' <summary>
    ''' Returns one item per client that has active projects for the given contract value, with the
    ''' count of those rows shown after the name.
    ''' </summary>
    Public Shared Function LoadRecursosClienteXDNI(ByVal acom As cComunArea, ByVal aDNI As String) As Collection
        Try

            Dim vO As New Collection

            ''Consulta hecha a nivel directo de BD, qGen necesita instancia de cPrimerVistazo que no tenemos y no podemos crear
            ''porque se busca precisamente para crearla
            Dim qg As cQueryGen
            qg = acom.BaseDatos.NewQueryGenerator
            Dim ColCliId As New cQueryGen.cExpCol("CLIENTEID")
            Dim ColCliRaz As New cQueryGen.cExpCol("RAZONSOCIAL")
            qg.Columnas.Add(ColCliId)
            qg.Columnas.Add(ColCliRaz)
            qg.Columnas.Add(New cQueryGen.cExpFuncion("COUNT*"))
            qg.Table = "VIEW_PROYECTO_ACTIVO"
            ' Compares CONTRATO with the value received as aDNI.
            qg.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("" & "CONTRATO" & " = " & aDNI))
            qg.GroupBy.Add(ColCliId)
            qg.GroupBy.Add(ColCliRaz)
            qg.OrderBy.Add(ColCliRaz)
            qg.DbgTipo = CDebugItem.eTipoCodigo.DatosPreCargados
            qg.DbgInfo = "cPrimerVistazo|LoadRecursosClienteXDNI(" & aDNI & ")"

            With qg.Build_And_Execute_Select
                While Not .EOF
                    Dim it As New cPrimerVistazoItem(acom, Nothing)
                    ' Column 2 is the COUNT(*) column, so a client with three matching rows is
                    ' shown as "Name [3]".
                    it.Nombre = .Campo("RazonSocial") & " [" & .Fields(2) & "]"
                    it.Id = CType(.Campo("ClienteID"), String)
                    ' Items are added without a key, so the result can only be walked in query
                    ' order, which is by company name.
                    vO.Add(it)
                    .MoveNext()
                End While
                .Close()
            End With

            Return vO
        Catch ex As Exception
            ' Failures are handed to TrataErrorSTATIC and the caller gets Nothing instead of a
            ' partial list.
            TrataErrorSTATIC(ex, acom, "LoadRecursosClienteXDNI(" & aDNI & ")", False)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Prunes aListaItems in place: an item is kept when its id appears in brackets in the
    ''' authorized list, or when the recursive call on its Inferiores reports a match; otherwise it
    ''' is removed by Id.
    ''' </summary>
    Protected Shared Function pFiltrarItems(ByVal acom As cComunArea, ByVal aIdRepositorio As String, ByRef aListaItems As Collection, Optional ByVal ListaItemsAutorizados As String = Nothing, Optional ByVal IdDNIAlt As String = "") As Boolean
        Dim It As cPrimerVistazoAtributo
        Dim ItemAutorizado As Boolean = False

        ' The authorized list is fetched only at the top call and then passed down, so the
        ' database is hit once per filtering.
        If ListaItemsAutorizados Is Nothing Then ListaItemsAutorizados = pGetItemsAutorizados(acom, IdDNIAlt)

        ' "*" means everything is allowed, so nothing is removed and True is returned.
        If ListaItemsAutorizados = "*" Then Return True

        For Each It In aListaItems
            ' Ids are matched in brackets so "[1]" does not match inside "[12]"; for example, with
            ' "[5][7]" an item with id 5 is kept.
            If ListaItemsAutorizados.Contains("[" & It.Id & "]") Then
                ItemAutorizado = True
            Else
                If Not pFiltrarItems(acom, aIdRepositorio, It.Inferiores, ListaItemsAutorizados, IdDNIAlt) Then
                    'SI NO TIENE ITEMS INFERIORES O NINGUNO ESTA AUTORIZADO DEBEMOS ELIMINARLO
                    If aListaItems.Contains(It.Id) Then aListaItems.Remove(It.Id)
                End If
            End If
        Next
        ' Becomes True only when an item in this list matches directly; a kept item whose only
        ' matches sit below it does not change the value.
        Return ItemAutorizado

    End Function

    Private Shared Function pGetItemsAutorizados(ByVal acom As cComunArea, Optional ByVal DNIAlt As String = "") As String
        Try
            ' When the procedure does not exist the answer is "*", so filtering is skipped on
            ' databases without it.
            If Not acom.BaseDatos.ExisteElProcedimiento("PC_PRIMERVISTAZO_FILTRO") Then Return "*" 'SI NO EXISTE EL PROCEDIMIENTO DDBB, registro obsoleto,
            Dim bDNIAlt As Boolean = cUtilCadena.IsNull(DNIAlt)

            ' An empty DNIAlt falls back to the session's own DNI; the procedure receives the
            ' employee's contract, not the DNI.
            Dim StrDNI As String = IIf(bDNIAlt, acom.MiDNI.ToString, DNIAlt)
            Dim cont = cEmpleado.ContratoXDNI(acom.BaseDatos, StrDNI)
            Dim ret As String = ""

            Dim q As String = "EXEC dbo.PC_PRIMERVISTAZO_FILTRO " & cont
            Dim s As New cSelect_(acom.BaseDatos, q)
            If s.EOF Then
                s.Close()
                ' No rows gives an empty list, and pFiltrarItems then removes every item whose
                ' subtree has no authorized id.
                Return ""
            End If
            While Not s.EOF
                Dim vO As String = s.Campo(0).ToString.Trim
                ' A single "*" row overrides any ids already gathered.
                If vO = "*" Then
                    s.Close()
                    Return "*"
                End If
                ' Builds a bracketed, duplicate-free list; rows "5", "7", "5" give "[5][7]".
                If vO <> "" And ret.Contains("[" & vO & "]") = False Then
                    ret &= "[" & vO & "]"
                End If
                s.MoveNext()
            End While
            s.Close()

            Return ret

        Catch ex As Exception
            ' Any error also yields an empty list, which filters like a result with no rows rather
            ' than like "*".
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Reads the attribute rows visible to an employee, keyed in the result by Id, and then applies
    ''' the authorization filter.
    ''' </summary>
    Public Shared Function LoadAtributosXDNI(ByVal acom As cComunArea, ByVal aPrimerVistazo As cPrimerVistazo, ByVal aDNI As String, Optional ByVal IdPuesto As String = "") As Collection
        Try
            Dim ExisteColRepo As Object = acom.BaseDatos.ExisteColumna("REPOSITORIO", "VIEW_PRIMERVISTAZOATRIBUTO")
            Dim Base As New Collection
            Dim qg As cQueryGen

            qg = acom.BaseDatos.NewQueryGenerator
            qg.Columnas = cQueryGen._Str2ListOfColumns("ID,NOMBRE,PRIMERVISTAZOCARPETA,SQLVARIABLES,SQL4SELECT,SQL4COUNT,SQLCOND,SQLORDEN,ACTUALIZARNUMERO,ORDEN,SISTEMA,DNI,PUESTO,CATALOGFORMULARIODESIGNER,COPIADODESDE,SQLGROUP,SQLFROMGROUP,SQLSUM,BUSQUEDA")
            qg.Table = "VIEW_PRIMERVISTAZOATRIBUTO"

            'Añadimos el filtrado de Empleado/Puesto
            qg.WhereCondition.Booleancond = cQueryGen.eBooleanCond.And_

            ' Visibility rule: rows assigned to nobody (no DNI and no post), rows for the
            ' employee's post when one is given, or rows for this DNI.
            Dim ControlEmpleadoPuesto As New cQueryGen.cBooleanExp
            ControlEmpleadoPuesto.Booleancond = cQueryGen.eBooleanCond.Or_

            Dim ControlCampoEmpPuesto As New cQueryGen.cBooleanExp()
            ControlCampoEmpPuesto.Booleancond = cQueryGen.eBooleanCond.And_
            ControlCampoEmpPuesto.Condiciones.Add(cQueryGen._Str2SimpleCond("DNI IS NULL"))
            ControlCampoEmpPuesto.Condiciones.Add(cQueryGen._Str2SimpleCond("PUESTO IS NULL"))

            ControlEmpleadoPuesto.Condiciones.Add(ControlCampoEmpPuesto)
            If cUtilCadena.IsNotNull(IdPuesto) Then ControlEmpleadoPuesto.Condiciones.Add(cQueryGen._Str2SimpleCond("PUESTO=" & IdPuesto))
            ControlEmpleadoPuesto.Condiciones.Add(cQueryGen._Str2SimpleCond("DNI=" & aDNI))

            qg.WhereCondition.Condiciones.Add(ControlEmpleadoPuesto)


            ''Control de excluidos
            Dim qgSubsel As cQueryGen = acom.BaseDatos.NewQueryGenerator
            qgSubsel.Columnas.Add(New cQueryGen.cExpCol("PRIMERVISTAZOATRIBUTO"))
            qgSubsel.Table = "PRIMERVISTAZOATRIBUTOEXCLUIDO"
            qgSubsel.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("DNI=" & aDNI))

            ' Also leaves out attributes that this DNI has listed in
            ' PRIMERVISTAZOATRIBUTOEXCLUIDO.
            qg.WhereCondition.Condiciones.Add(New cQueryGen.cCond("ID", _
                      cQueryGen.eTipoCond.NoEnSubselect, _
                      New cQueryGen.cExpSubselect(qgSubsel)))

            ' The repository filter is added only when the view has that column, so databases
            ' without it load every row.
            If ExisteColRepo Then
                If cUtilCadena.IsNull(aPrimerVistazo.IdRepositorio) Then
                    qg.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("REPOSITORIO IS NULL"))
                Else
                    qg.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("REPOSITORIO" & "=" & aPrimerVistazo.IdRepositorio))
                End If
            End If

            qg.OrderBy = cQueryGen._Str2ListOfColumns("ORDEN,NOMBRE")

            qg.DbgTipo = CDebugItem.eTipoCodigo.DatosPreCargados
            qg.DbgInfo = "cPrimerVistazo|LoadAtributosXDNI(" & aDNI & ")"

            Dim rs As cSelect_ = qg.Build_And_Execute_Select
            While Not rs.EOF
                Dim ca As New cPrimerVistazoAtributo(acom, aPrimerVistazo)
                If ca.LoadXRow(rs) Then
                    ' Keys replace "+" with "(PLUS)", so an id "3+1" gets the key "A3(PLUS)1".
                    ca.Key = (PREFIJO_ELEMENTO_LISTA & ca.Id).Replace("+", "(PLUS)")

                    ' On a repeated Id the first row in ORDEN, NOMBRE order wins.
                    If Not Base.Contains(ca.Id) Then
                        ca.MiPrimerVistazo = aPrimerVistazo
                        Base.Add(ca, ca.Id)
                    End If


                End If
                rs.MoveNext()
            End While

            rs.Close()


            ' Passing Nothing makes pFiltrarItems fetch the authorized list for aDNI itself; its
            ' Boolean result is not needed because the pruning is done in place on Base.
            pFiltrarItems(acom, aPrimerVistazo.IdRepositorio, Base, Nothing, aDNI)

            Return Base


        Catch ex As Exception
            TrataErrorSTATIC(ex, acom, "LoadAtributosXDNI(" & aDNI & ")", False)
            Return Nothing
        End Try

    End Function

    Public Function CargarPrimervistazo(ByVal acom As cComunArea) As Collection
        ' Folders must be loaded before the attributes because each attribute is placed by looking
        ' up its folder through FindItem over pBaseItems.
        pBaseItems = LoadCarpetasXDNI(acom, IdRepositorio, pEmpleadoAlt.DNI, pEmpleadoAlt.IdPuesto)

        Dim Atributos As Collection = LoadAtributosXDNI(acom, Me, pEmpleadoAlt.DNI, pEmpleadoAlt.IdPuesto)

        If Not Atributos Is Nothing Then
            For Each ca As cPrimerVistazoAtributo In Atributos

                ' An attribute whose folder is not in the loaded tree is left out, and so is every
                ' attribute when the folder load returned Nothing.
                Dim Pp As cPrimerVistazoCarpeta = CType(FindItem(cPrimerVistazo.PREFIJO_CARPETA & ca.IdPrimerVistazoCarpeta), cPrimerVistazoCarpeta)
                If Not Pp Is Nothing Then
                    ca.Key = (PREFIJO_ELEMENTO_LISTA & ca.Id).Replace("+", "(PLUS)")
                    ' Inferiores are keyed by Key, so an attribute already attached is not added
                    ' twice by a second load.
                    If Not Pp.Inferiores.Contains(ca.Key) Then Pp.Inferiores.Add(ca, ca.Key)
                    ca.Carpeta = Pp
                End If
            Next
        End If
        Return pBaseItems

    End Function

    ''' <summary>
    ''' Returns the root folders with subfolders attached below them. Folders are read when they are
    ''' shared or belong to this DNI, are not excluded for it, and contain at least one attribute
    ''' that the same employee, post and repository rules make visible.
    ''' </summary>
    Public Shared Function LoadCarpetasXDNI(ByVal acom As cComunArea, ByVal aIdRepositorio As String, ByVal aDNI As String, Optional ByVal IdPuesto As String = "") As Collection
        Try
            ' Checks the REPOSITORIO column on the base table, while the attribute loader checks
            ' the view.
            Dim ExisteColRepo As Object = acom.BaseDatos.ExisteColumna("REPOSITORIO", "PRIMERVISTAZOATRIBUTO")
            Dim Base As New Collection
            Dim ListaCarpetas As New Collection
            Dim qg As cQueryGen
            Dim qgSubsel As cQueryGen
            qg = acom.BaseDatos.NewQueryGenerator

            qg.Table = "PRIMERVISTAZOCARPETA"

            Dim mec As cQueryGen.cBooleanExp
            qg.WhereCondition.Booleancond = cQueryGen.eBooleanCond.And_

            mec = New cQueryGen.cBooleanExp(New cQueryGen.cCond() {cQueryGen._Str2SimpleCond(("DNI IS NULL")), cQueryGen._Str2SimpleCond("DNI = " & aDNI)}, cQueryGen.eBooleanCond.Or_)
            qg.WhereCondition.Condiciones.Add(mec)

            qgSubsel = acom.BaseDatos.NewQueryGenerator
            qgSubsel.Columnas.Add(New cQueryGen.cExpCol("PRIMERVISTAZOCARPETA"))
            qgSubsel.Table = "PRIMERVISTAZOCARPETAEXCLUIDO"

            qgSubsel.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("DNI=" & aDNI))

            qg.WhereCondition.Condiciones.Add(New cQueryGen.cCond("ID", _
                      cQueryGen.eTipoCond.NoEnSubselect, _
                      New cQueryGen.cExpSubselect(qgSubsel)))

            'Subselect para comprobar si está activa o no
            qgSubsel = acom.BaseDatos.NewQueryGenerator
            qgSubsel.Distinct = True
            qgSubsel.Columnas.Add(New cQueryGen.cExpCol("PRIMERVISTAZOCARPETA"))

            qgSubsel.Table = "PRIMERVISTAZOATRIBUTO"
            qgSubsel.WhereCondition.Booleancond = cQueryGen.eBooleanCond.And_

            ''Añadimos el filtrado de Empleado/Puesto
            Dim ControlEmpleadoPuesto As New cQueryGen.cBooleanExp
            ControlEmpleadoPuesto.Booleancond = cQueryGen.eBooleanCond.Or_
            ControlEmpleadoPuesto.Condiciones.Add(New cQueryGen.cBooleanExp(New cQueryGen.cCond() {cQueryGen._Str2SimpleCond("DNI IS NULL"), cQueryGen._Str2SimpleCond("PUESTO IS NULL")}, cQueryGen.eBooleanCond.And_))
            If cUtilCadena.IsNotNull(IdPuesto) Then ControlEmpleadoPuesto.Condiciones.Add(cQueryGen._Str2SimpleCond("PUESTO=" & IdPuesto))
            ControlEmpleadoPuesto.Condiciones.Add(cQueryGen._Str2SimpleCond("DNI=" & aDNI))

            qgSubsel.WhereCondition.Condiciones.Add(ControlEmpleadoPuesto)

            ''Control de excluidos
            Dim qgSubsel2 As cQueryGen = acom.BaseDatos.NewQueryGenerator
            qgSubsel2.Columnas.Add(New cQueryGen.cExpCol("PRIMERVISTAZOATRIBUTO"))
            qgSubsel2.Table = "PRIMERVISTAZOATRIBUTOEXCLUIDO"
            qgSubsel2.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("DNI=" & aDNI))

            qgSubsel.WhereCondition.Condiciones.Add(New cQueryGen.cCond("ID", _
                      cQueryGen.eTipoCond.NoEnSubselect, _
                      New cQueryGen.cExpSubselect(qgSubsel2)))


            If ExisteColRepo Then
                If cUtilCadena.IsNull(aIdRepositorio) Then
                    qgSubsel.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("REPOSITORIO IS NULL"))
                Else
                    qgSubsel.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("REPOSITORIO" & "=" & aIdRepositorio))
                End If
            End If

            ' A folder without any visible attribute is not read here, although pAddCarpetasPadre
            ' can still bring it in later as an ancestor.
            qg.WhereCondition.Condiciones.Add(New cQueryGen.cCond("ID", _
                          cQueryGen.eTipoCond.EnSubselect, _
                           New cQueryGen.cExpSubselect(qgSubsel)))

            ' Ordering by NIVEL first means that within the results, upper levels come before
            ' their descendants.
            qg.OrderBy = cQueryGen._Str2ListOfColumns("NIVEL,ORDEN,NOMBRE")
            qg.DbgTipo = CDebugItem.eTipoCodigo.DatosPreCargados
            qg.DbgInfo = "cPrimerVistazo|LoadCarpetasXDNI(" & aDNI & ")"

            Dim rs As cSelect_ = qg.Build_And_Execute_Select
            While Not rs.EOF
                Dim cp As New cPrimerVistazoCarpeta(acom)
                If cp.LoadXRow(rs) Then
                    cp.Key = (PREFIJO_CARPETA & cp.Id).Replace("+", "(PLUS)")
                    cp.TipoIcono = IIf(cp.Id = "", EnumTipoIcono.ICONO_CARPETA_PUBLIC, EnumTipoIcono.ICONO_CARPETA_PRIV)
                    ' Base holds every folder keyed by Id, while ListaCarpetas holds only the
                    ' roots keyed by Key; the two key styles are relied on below.
                    If Not Base.Contains(cp.Id) Then Base.Add(cp, cp.Id)
                    ' A folder is treated as a root when its level is 0 or it has no parent id.
                    If cp.Nivel = 0 Or cp.IdSuperior = "" Then
                        ''SOLO añadimos a lista carpetas padre
                        If Not ListaCarpetas.Contains(cp.Key) Then ListaCarpetas.Add(cp, cp.Key)
                    End If
                End If

                rs.MoveNext()
            End While

            rs.Close()

            ' Brings in the ancestors of each folder by id, so a visible subfolder keeps its chain
            ' up to a root even when the filters did not return the ancestors.
            For Each Car As cPrimerVistazoCarpeta In Base
                pAddCarpetasPadre(acom, Car, Base, ListaCarpetas)
            Next

            ' LoopControl records every folder already placed, so no folder is attached twice and
            ' a parent chain that loops back cannot recurse forever.
            Dim LoopControl As New Collection
            For Each Car As cPrimerVistazoCarpeta In ListaCarpetas
                If Not LoopControl.Contains(Car.Key) Then LoopControl.Add(Car.Key, Car.Key)
                pCargarCarpetasHijas(Car, Base, LoopControl)
            Next


            Return ListaCarpetas

        Catch ex As Exception
            TrataErrorSTATIC(ex, acom, "LoadCarpetasXDNI(" & aDNI & ")", False)
            Return Nothing
        End Try


    End Function


    ''' <summary>
    ''' As called here, the third argument is the caller's Id-keyed folder set and the fourth is the
    ''' Key-keyed root list; each loaded ancestor goes into the former, and the topmost one also
    ''' goes into the latter.
    ''' </summary>
    Private Shared Sub pAddCarpetasPadre(ByVal acom As cComunArea, ByVal aCarp As cPrimerVistazoCarpeta, ByRef ListaCarpetas As Collection, ByRef Base As Collection)
        If aCarp.IdSuperior <> "" And Not ListaCarpetas.Contains(aCarp.IdSuperior) Then
            Dim cp As New cPrimerVistazoCarpeta(acom)
            ' Ancestors are loaded one by one by id, walking up until a level-0 folder or one
            ' without a parent is reached.
            If cp.LoadXId(aCarp.IdSuperior) Then
                cp.Key = (PREFIJO_CARPETA & cp.Id).Replace("+", "(PLUS)")
                cp.TipoIcono = IIf(cp.Id = "", EnumTipoIcono.ICONO_CARPETA_PUBLIC, EnumTipoIcono.ICONO_CARPETA_PRIV)
                If Not ListaCarpetas.Contains(cp.Id) Then ListaCarpetas.Add(cp, cp.Id)
                If cp.Nivel = 0 Or cp.IdSuperior = "" Then
                    If Not Base.Contains(cp.Key) Then Base.Add(cp, cp.Key)
                Else
                    pAddCarpetasPadre(acom, cp, ListaCarpetas, Base)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Depth-first attachment: every unplaced folder whose IdSuperior equals the parent's Id is
    ''' added to the parent's Inferiores, marked as placed, and then given its own children.
    ''' </summary>
    Private Shared Sub pCargarCarpetasHijas(ByVal CarpetaPadre As cPrimerVistazoCarpeta, ByRef ListaCarpetas As Collection, ByRef LoopControl As Collection)
        Try
            For Each Sc As cPrimerVistazoCarpeta In ListaCarpetas
                If Not LoopControl.Contains(Sc.Key) Then
                    If Sc.IdSuperior = CarpetaPadre.Id Then
                        If Not CarpetaPadre.Inferiores.Contains(Sc.Key) Then
                            CarpetaPadre.Inferiores.Add(Sc, Sc.Key)
                            ' Setting Padre here gives each subfolder a link back to its parent.
                            Sc.Padre = CarpetaPadre 'MUY IMPORTANTE RECORDAR QUIEN ES SU PADRE
                            LoopControl.Add(Sc.Id, Sc.Key)
                            pCargarCarpetasHijas(Sc, ListaCarpetas, LoopControl)
                        End If
                    End If
                End If
            Next

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Uses the acom passed in for the lazy load, not MiCom.
    ''' </summary>
    Public ReadOnly Property TodosLosItems(ByVal acom As cComunArea, Optional ByVal ForzarRefresco As Boolean = False) As Collection
        Get
            If pBaseItems Is Nothing Then CargarPrimervistazo(acom)
            ' Built on first use or when ForzarRefresco is set; otherwise the cached list is
            ' returned even if the tree has been reloaded since.
            If (pTodosLosItems Is Nothing) Or ForzarRefresco Then
                pTodosLosItems = New Collection
                For Each I As cPrimerVistazoItem In pBaseItems
                    ' Each top-level item contributes itself followed by its AllInferiores, and a
                    ' Key seen before is skipped.
                    Dim Inf As Collection = I.AllInferiores
                    If Not pTodosLosItems.Contains(I.Key) Then pTodosLosItems.Add(I, I.Key)
                    If Not Inf Is Nothing Then
                        For Each In2 As cPrimerVistazoItem In Inf
                            If Not pTodosLosItems.Contains(In2.Key) Then pTodosLosItems.Add(In2, In2.Key)
                        Next
                    End If
                Next
            End If
            Return pTodosLosItems
        End Get
    End Property


    ''' <summary>
    ''' Writes the tree as a "primer_vistazo" root element carrying the repository id, and each
    ''' top-level item appends its own XML below it.
    ''' </summary>
    Public Function PrimerVistazo2XML() As System.Xml.XmlDocument
        Dim oXML As New System.Xml.XmlDocument
        Dim XMLListaCarpeta As System.Xml.XmlElement

        XMLListaCarpeta = oXML.CreateElement("primer_vistazo")
        oXML.AppendChild(XMLListaCarpeta)

        XMLListaCarpeta.SetAttribute("id", IdRepositorio)

        For Each elem As cPrimerVistazoItem In pBaseItems
            elem.PrimerVistazoItem2XML(oXML, XMLListaCarpeta)
        Next

        Return oXML
    End Function

End Class
