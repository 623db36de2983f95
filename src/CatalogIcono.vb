' Resolves icon records by id and writes icon files stored in the database out to disk. The
' cCatalogIcono default property first checks its cache. It then treats ids 1 to 999 as predefined
' icons, built without any database read. Any other id makes a new cIcono load itself through
' LoadXId, and the icon is cached only when that load succeeds. LoadXId selects the CATALOGICONO
' row together with the byte length of its ARCHIVO column, and LoadXsel uses a URL or that length
' to set the icon type. LeerIcono acts only on the ArchivoEnBD type, so a load must come first.
Imports System.IO
Imports System.Data.SqlClient
Imports _Comunes.cUtilCadena


<Serializable()> Public Class cCatalogIcono : Inherits cClaseBaseConBd

    ''' <summary>
    ''' Inclusive upper bound of ids handled as predefined icons, which never reach the database.
    ''' </summary>
    Public Const RANGO_ICONOS_PREDEFINIDOS As Integer = 999
    Public Const EXTENSION_ICONOS_PREDEFINIDOS As String = ".gif"
    ''' <summary>
    ''' Holds icons loaded from the database, keyed by the id text exactly as passed in; predefined
    ''' icons are never added here.
    ''' </summary>
    Protected pCatalogo As New Collection ' OJO NO SE USA CIRCLE REFERENCE

    Sub New(ByVal aBD As _Comunes.cbasedatos)
        MyBase.New(aBD)
    End Sub

    Public ReadOnly Property Catalogo() As Collection
        Get
            Return pCatalogo
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for a null id or for an id with no matching row. Example: "12" gives a new
    ''' predefined icon with Id 12 on every call, while "1500" is queried once and then served from
    ''' the cache.
    ''' </summary>
    Default ReadOnly Property Get_Icono(ByVal aId As String) As cIcono
        Get
            If IsNull(aId) Then Return Nothing
            If pCatalogo.Contains(aId) Then Return pCatalogo(aId)

            Dim aOBJ As cIcono
            aOBJ = IconoPredef(aId)
            If Not aOBJ Is Nothing Then Return aOBJ


            aOBJ = New cIcono(Me.BaseDatos)
            If aOBJ.LoadXId(BaseDatos, aId) Then
                pCatalogo.Add(aOBJ, aId)
                Return aOBJ
            Else : Return Nothing
            End If
        End Get
    End Property

    Public Function IconoPredef(ByVal aId As String) As cIcono
        ' Non-numeric text such as "abc" returns Nothing here, so the caller falls through to the
        ' database lookup.
        If Not IsNumeric(aId) Then Return Nothing
        Return IconoPredef(CInt(aId))
    End Function
    Public Function IconoPredef(ByVal aId As Integer) As cIcono
        ' Both bounds are inclusive, so 0, negative ids and 1000 return Nothing.
        If aId >= 1 And aId <= RANGO_ICONOS_PREDEFINIDOS Then
            Return New cIcono(Me.BaseDatos) With {.Id = aId}
        Else : Return Nothing
        End If
    End Function
End Class

<Serializable()> Partial Public Class cIcono
    Inherits cClaseBaseConBd

    Public Id As String
    Public Nombre As String
    Public URL As String
    Public EnDisco As Boolean = False
    ''' <summary>
    ''' Stays at the default until a load decides otherwise; LeerIcono does nothing unless the type
    ''' is ArchivoEnBD.
    ''' </summary>
    Public TipoIcono As eTipo = eTipo.ConLosDEmasIconos
    ''' <summary>
    ''' Byte length of the stored file taken from the CONARCHIVO column; it stays 0 when the row has
    ''' a URL.
    ''' </summary>
    Public Datalength As Long = 0

    Public Enum eTipo
        ConLosDEmasIconos = 0
        Url = 1
        ArchivoEnBD = 2
    End Enum

    Sub New(ByVal aBD As _Comunes.cbasedatos)
        MyBase.New(aBD)
    End Sub

    Function LoadXsel(ByVal sel As _Comunes.cSelect_) As Boolean

        Try

            If sel Is Nothing Then Return False
            If sel.EOF Then Return False

            Id = sel.Campo("Id").ToString.Trim
            Nombre = sel.Campo("Nombre").ToString.Trim
            URL = sel.Campo("URL").ToString.Trim

            ' Icono
            TipoIcono = eTipo.ConLosDEmasIconos

            ' A non-empty URL takes precedence, so the stored length is read only when there is no
            ' URL. A missing CONARCHIVO column or a length of 0 leaves the type at
            ' ConLosDEmasIconos.
            If Not IsNull(URL) Then
                TipoIcono = eTipo.Url

            Else : Datalength = sel.CampoNumSiExiste("CONARCHIVO", 0)
                If Datalength > 0 Then
                    TipoIcono = eTipo.ArchivoEnBD
                End If

            End If

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    Function LoadXId(ByVal aBD As _Comunes.cbasedatos, ByVal aId As String) As Boolean

        Try
            ' The id is concatenated into the WHERE text, so a non-numeric id fails here without
            ' running a query.
            If Not IsNumeric(aId) Then Return False

            Dim Q As _Comunes.cQueryGen

            Q = aBD.NewQueryGenerator
            Q.Table = "CATALOGICONO"
            Q.Columnas.Add(New _Comunes.cQueryGen.cExp("*"))

            ' Selecting DATALENGTH(ARCHIVO) as CONARCHIVO lets LoadXsel tell whether a file is
            ' stored without needing its bytes.
            Dim e As New _Comunes.cQueryGen.cExpFuncion("DATALENGTH", "ARCHIVO")
            e.AliasAs = "CONARCHIVO"
            Q.Columnas.Add(e)

            Q.WhereCondition.Condiciones.Add(_Comunes.cQueryGen._Str2SimpleCond("ID=" & aId))

            Q.DbgTipo = _Comunes.CDebugItem.eTipoCodigo.Query
            Q.DbgInfo = DbgInfo("LoadXId", aId)

            Return LoadXsel(Q.Build_And_Execute_Select())

        Catch ex As Exception
            Return False
        End Try

    End Function

    Function LeerIcono(ByVal Rutacompleta As String, Optional ByVal ForzarDescarga As Boolean = False) As Boolean

        Try

            If Me.TipoIcono <> eTipo.ArchivoEnBD Then Return False

            Dim mFile As New FileInfo(Rutacompleta)

            ' Skips the read only when the file exists and EnDisco says this object already wrote
            ' it; ForzarDescarga forces a rewrite.
            If mFile.Exists And EnDisco And Not ForzarDescarga Then Return True
            ' EnDisco is cleared on both paths, so a failed read below leaves it False and the old
            ' file already deleted.
            If mFile.Exists Then             ' borrar el icono antiguo
                EnDisco = False
                mFile.Delete()
            Else : EnDisco = False
            End If

            ' salvar como
            If Me.BaseDatos.LeerArchivo("CATALOGICONO", "ARCHIVO", " WHERE ID=" & Id, Rutacompleta) Then
                EnDisco = True
                Return True
            Else : Return False
            End If
        Catch ex As Exception
            TrataError(ex)
            Return False
        End Try

    End Function

End Class
