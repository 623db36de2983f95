' Builds an in-memory catalog of agenda entry types keyed by eCatalogAgenda. It starts from fixed
' defaults and then overwrites them with whatever the CATALOGAGENDA table holds for those same
' types. The constructor must fill the Hashtable before reading the table, because the load step
' only updates entries that already exist. The read-only properties then look up one type at a
' time and fall back to a fixed value (empty text, True or an empty icon) when the type has no
' entry.
Imports _Comunes

<Serializable()> _
Public Class cCatalogAgenda


#Region "Pros privadas"
    ''' <summary>
    ''' Maps each eCatalogAgenda value, boxed as the key, to its cCatalogItemAgenda; every property
    ''' reads from it.
    ''' </summary>
    Protected Nombres As Hashtable
#End Region

#Region "Constructor"
    Public Sub New(ByVal aCom As cComunArea)
        Call RellenarColeccionDeNombres()
        Call pCargarValorCatalogo(aCom)
    End Sub
    ''' <summary>
    ''' Each item gets its enum value as text, a ¬-prefixed label, a plain label, a default length
    ''' in minutes and an icon file name. Reunion and Visita default to 120 minutes, Proceso to 0
    ''' and the rest to 30. Hashtable.Add throws on a duplicate key, so each type may appear once.
    ''' </summary>
    Private Sub RellenarColeccionDeNombres()
        Nombres = New Hashtable
        Nombres.Add(eCatalogAgenda.Actividad, New cCatalogItemAgenda(CStr(eCatalogAgenda.Actividad), "¬Actividad", "Actividad", 30, "", "listaactiv_tipo_actividad.gif"))
        Nombres.Add(eCatalogAgenda.Envio, New cCatalogItemAgenda(CStr(eCatalogAgenda.Envio), "¬Envio", "Envio", 30, "", "listaactiv_tipo_envio.gif"))
        Nombres.Add(eCatalogAgenda.Reunion, New cCatalogItemAgenda(CStr(eCatalogAgenda.Reunion), "¬Reunion", "Reunion", 120, "", "listaactiv_tipo_reunion.gif"))
        Nombres.Add(eCatalogAgenda.Llamada, New cCatalogItemAgenda(CStr(eCatalogAgenda.Llamada), "¬Llamada", "Llamada", 30, "", "listaactiv_tipo_llamada.gif"))
        Nombres.Add(eCatalogAgenda.Visita, New cCatalogItemAgenda(CStr(eCatalogAgenda.Visita), "¬Visita", "Visita", 120, "", "listaactiv_tipo_visita.gif"))
        Nombres.Add(eCatalogAgenda.Proceso, New cCatalogItemAgenda(CStr(eCatalogAgenda.Proceso), "¬Proceso", "Proceso", 0, "", "listaactiv_tipo_proceso.gif"))

    End Sub
#End Region

#Region " Propiedades "
    Default Public ReadOnly Property Nombre(ByVal Tipo As eCatalogAgenda) As String
        Get
            If Nombres.Contains(Tipo) Then
                Return CType(Nombres(Tipo), cCatalogItem).Nombre
            Else
                Return ""
            End If
        End Get
    End Property
    Protected Sub pCargarValorCatalogo(ByVal aCom As cComunArea)

        Dim oRS As _Comunes.cSelect_
        Dim Tipo As eCatalogAgenda
        Try

            oRS = aCom.BaseDatos.Select_AllRows("CATALOGAGENDA", -1, "ID", -1, _Comunes.CDebugItem.eTipoCodigo.Otros, "cCatalogAgenda.pCargarValorCatalogo")

            While Not oRS.EOF
                ' Converting to the enum type before the lookup matters: keys are boxed
                ' eCatalogAgenda values, and a boxed number of another type would not equal them.
                Tipo = CType(oRS.CampoNum("ID", Nothing), eCatalogAgenda)

                ' Rows whose ID is not one of the six built-in types are skipped; no entries are
                ' added.
                If Nombres.Contains(Tipo) Then
                    With CType(Nombres(Tipo), cCatalogItemAgenda)
                        .Nombre = oRS.CampoSiExiste("NOMBRE", CObj(.Nombre)).ToString
                        .CabeceraVisble = CBool(oRS.CampoBoolSiExiste("CABECERAVISIBLE", True, False))
                        .MinutosPredef = CInt(oRS.CampoNumSiExiste("MINUTOS", .MinutosPredef))
                    End With
                End If
                oRS.MoveNext()
            End While
        Catch ex As Exception
            ' The exception is handled here, so construction still completes; entries not reached
            ' before the failure keep their built-in values.
            cClaseBase.TrataErrorSTATIC(ex, aCom, "cCatalogAgenda.pCargarValorCatalogo", False)

        End Try

    End Sub
    Public ReadOnly Property NombreClaveParaFormularioAsociado(ByVal Tipo As eCatalogAgenda) As String
        Get
            If Nombres.Contains(Tipo) Then
                Return CType(Nombres(Tipo), cCatalogItemAgenda).NombreParaForm
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the minutes as text, e.g. "120" for Reunion when the table leaves it unchanged, and
    ''' "" for a type with no entry.
    ''' </summary>
    Public ReadOnly Property MinutosPredefinidosXtipo(ByVal Tipo As eCatalogAgenda) As String
        Get
            If Nombres.Contains(Tipo) Then
                Return CType(Nombres(Tipo), cCatalogItemAgenda).MinutosPredef
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Unlike the other lookups, a type with no entry counts as enabled.
    ''' </summary>
    Public ReadOnly Property HabilitadoXtipo(ByVal Tipo As eCatalogAgenda) As Boolean
        Get
            If Nombres.Contains(Tipo) Then
                Return CType(Nombres(Tipo), cCatalogItemAgenda).CabeceraVisble
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property Clave(ByVal Tipo As eCatalogAgenda) As String
        Get
            If Nombres.Contains(Tipo) Then
                Return CType(Nombres(Tipo), cCatalogItemAgenda).Clave
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns the live Hashtable itself, so changes made by a caller are seen by every property of
    ''' this instance.
    ''' </summary>
    Public ReadOnly Property Catalogo() As Hashtable
        Get
            Return Nombres
        End Get
    End Property
    ''' <summary>
    ''' DBNull, or any value that cannot be converted to the enum, maps to SinAsignar instead of
    ''' throwing.
    ''' </summary>
    Public ReadOnly Property BD2eCatalogAgenda(ByVal Tipo As Object, ByVal Modo As Object) As eCatalogAgenda
        Get
            Try
                If Tipo Is System.DBNull.Value Then
                    Return eCatalogAgenda.SinAsignar
                Else
                    Return CType(Tipo, eCatalogAgenda)
                End If

            Catch ex As Exception
                Return eCatalogAgenda.SinAsignar
            End Try
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Types without an entry get the URL that cAppIco gives for "Vacio.gif".
    ''' </summary>
    Public ReadOnly Property UrlIconoXTipo(ByVal Tipo As eCatalogAgenda, ByVal acom As cComunArea) As String
        Get
            If Nombres.Contains(Tipo) Then
                Return cAppIco.UrlIcoXNombre(CType(Nombres(Tipo), cCatalogItemAgenda).IdIcon, acom)
            Else
                Return cAppIco.UrlIcoXNombre("Vacio.gif", acom)
            End If
        End Get
    End Property


End Class
