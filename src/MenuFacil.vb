' Builds an in-memory menu, with its buttons, its window, an optional title and its checks, from
' database tables, starting from a list of cPrimerVistazoAtributo. The constructor runs Cargar,
' which resets every element and then queries the buttons joined to those attributes. It takes the
' menu id from the first button row and uses that id to read the window, the title and the checks.
' Colours arrive as hexadecimal strings and pass through _RgbAColor, and Boton and Check later
' look up loaded elements by id.
Imports System.Drawing

<Serializable()> _
Public Class MenuFacil
    Inherits cClaseBaseConBd

#Region "Atributos y propiedades"

    ''' <summary>
    ''' True only once the buttons, window and checks have all been read without an exception.
    ''' Cargar recomputes it on every call.
    ''' </summary>
    Dim _cargado As Boolean
    Public ReadOnly Property Cargado() As Boolean
        Get
            Return _cargado
        End Get
    End Property

    ''' <summary>
    ''' Menu id. It stays 0 until Cargar takes it from the first button row, and the window and
    ''' check queries filter on it.
    ''' </summary>
    Dim _id As Integer
    Public ReadOnly Property Id() As Integer
        Get
            Return _id
        End Get
    End Property

    ''' <summary>
    ''' One element per button row, in query order. Cargar replaces the list on each call, so it is
    ''' never Nothing after construction.
    ''' </summary>
    Dim _listaBotones As List(Of MenuFacilElementoBoton)
    Public ReadOnly Property ListaBotones() As List(Of MenuFacilElementoBoton)
        Get
            Return _listaBotones
        End Get
    End Property

    Dim _listaChecks As List(Of MenuFacilElementoCheck)
    Public ReadOnly Property ListaChecks() As List(Of MenuFacilElementoCheck)
        Get
            Return _listaChecks
        End Get
    End Property

    Dim _mostradoAlInicio As Boolean
    Public Property MostradoAlInicio() As Boolean
        Get
            Return _mostradoAlInicio
        End Get
        Set(ByVal value As Boolean)
            _mostradoAlInicio = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing when the menu has no title row, so callers must check it before use.
    ''' </summary>
    Dim _titulo As MenuFacilElementoTitulo
    Public ReadOnly Property Titulo() As MenuFacilElementoTitulo
        Get
            Return _titulo
        End Get
    End Property

    Dim _ventana As MenuFacilElementoVentana
    Public ReadOnly Property Ventana() As MenuFacilElementoVentana
        Get
            Return _ventana
        End Get
    End Property

#End Region

#Region "Metodos"

    ''' <summary>
    ''' Resets everything first, so it can be called again with another attribute list, and it
    ''' returns the value it stores in _cargado. A failure part-way leaves in place whatever was
    ''' already added, such as buttons or the window.
    ''' </summary>
    Public Function Cargar(ByVal primerVistazoAtributos As List(Of cPrimerVistazoAtributo)) As Boolean
        Try
            ' Setting the Integer to Nothing gives 0, which the button loop treats as meaning no
            ' menu id has been taken yet.
            _id = Nothing
            _listaBotones = New List(Of MenuFacilElementoBoton)
            _listaChecks = New List(Of MenuFacilElementoCheck)
            _ventana = Nothing
            _titulo = Nothing
            ' An empty or missing list runs no query and leaves the element lists empty.
            If primerVistazoAtributos Is Nothing OrElse primerVistazoAtributos.Count < 1 Then
                _cargado = False
            Else
                Dim strIdsAtributos As String = String.Empty
                ' Builds a list with a leading comma, so ids 5, 8 and 13 give ",5,8,13".
                ' Substring(1) in the query then turns this into "5,8,13" for the IN clause.
                For Each atributo As cPrimerVistazoAtributo In primerVistazoAtributos
                    strIdsAtributos = String.Concat(strIdsAtributos, ",", atributo.Id)
                Next
                'ACTUALIZAMOS LOS BOTONOES.
                Dim dtBotones As DataTable = BaseDatos.AbrirSelect("SELECT B.ID BID, B.IDMENUFACIL, B.POSICIONSUPERIOR, B.POSICIONIZQUIERDA, B.ALTO, B.ANCHO, B.COLORTEXTO, B.COLORFONDO, B.COLORBORDE, B.CURVATURA, B.IDBOTON, B.IDFORMULARIO, B.IDPADRE, B.TEXTOTAMANO, B.VALORTAMANO, P.ID PID " & _
                                                                   "FROM MENUFACILBOTON B " & _
                                                                   "INNER JOIN PRIMERVISTAZOATRIBUTO P ON P.IDMENUFACILBOTON = B.ID " & _
                                                                   "WHERE P.ID IN (" & strIdsAtributos.Substring(1) & ")", 20)
                ' When no buttons match, the menu is reported as not loaded without raising an
                ' exception, and the window and checks are not read.
                If dtBotones Is Nothing OrElse dtBotones.Rows.Count < 1 OrElse dtBotones.Rows(0).Item(0) Is DBNull.Value Then
                    _cargado = False
                Else
                    ' Declared once outside the row loop and overwritten only on a match, where a
                    ' cPrimerVistazoAtributo Id equals the row's PId.
                    Dim pvAtributo As cPrimerVistazoAtributo = Nothing
                    For Each drBoton As DataRow In dtBotones.Rows
                        ' Only the first row sets the menu id. Later rows, even rows from another
                        ' menu, do not change it.
                        If _id = 0 Then _id = CType(drBoton("IdMenuFacil"), Integer)
                        For Each pva As cPrimerVistazoAtributo In primerVistazoAtributos
                            If pva.Id = CType(drBoton("PId"), Integer) Then
                                pvAtributo = pva
                                Exit For
                            End If
                        Next
                        ' A NULL colour becomes Nothing, which for the Color structure is
                        ' Color.Empty. An empty string instead goes through _RgbAColor and becomes
                        ' Color.Transparent.
                        Dim colorFondo As Color = If(drBoton("ColorFondo") Is DBNull.Value, Nothing, _RgbAColor(drBoton("ColorFondo")))
                        Dim colorTexto As Color = If(drBoton("ColorTexto") Is DBNull.Value, Nothing, _RgbAColor(drBoton("ColorTexto")))
                        Dim colorBorde As Color = If(drBoton("ColorBorde") Is DBNull.Value, Nothing, _RgbAColor(drBoton("ColorBorde")))
                        ' Curvature is -1 when NULL. Otherwise Math.Round rounds half to even, so
                        ' 2.5 gives 2 and 3.5 gives 4.
                        Dim curvatura As Integer = If(drBoton("Curvatura") Is DBNull.Value, -1, Math.Round(CType(drBoton("Curvatura"), Single), 0))
                        Dim textoTamano As Single = If(drBoton("TextoTamano") Is DBNull.Value, -1, CType(drBoton("TextoTamano"), Single))
                        Dim valorTamano As Single = If(drBoton("ValorTamano") Is DBNull.Value, -1, CType(drBoton("ValorTamano"), Single))
                        Dim botonPlan As MenuFacilReferenciaBotonPlan
                        ' Without IdBoton, no plan button reference is built. IdPadre stays
                        ' optional even when one is built, and a NULL IdFormulario becomes an
                        ' empty string through ToString.
                        If drBoton("IdBoton") Is DBNull.Value Then
                            botonPlan = Nothing
                        Else
                            Dim idPadre As Nullable(Of Integer)
                            If drBoton("IdPadre") Is DBNull.Value Then
                                idPadre = Nothing
                            Else
                                idPadre = CType(drBoton("IdPadre"), Integer)
                            End If
                            botonPlan = New MenuFacilReferenciaBotonPlan(CType(drBoton("IdBoton"), Integer), drBoton("IdFormulario").ToString, idPadre)
                        End If
                        ' Size, position and id columns are cast with no NULL check, so a NULL in
                        ' any of them throws, and Cargar then ends with Cargado false.
                        _listaBotones.Add(New MenuFacilElementoBoton(CType(drBoton("Alto"), Single), CType(drBoton("Ancho"), Single), botonPlan, colorBorde, colorFondo, colorTexto, curvatura, CType(drBoton("BId"), Integer), CType(drBoton("PosicionIzquierda"), Single), CType(drBoton("PosicionSuperior"), Single), pvAtributo, textoTamano, valorTamano))
                    Next
                    'ACTUALIZAMOS LA INFO DE LA VENTANA
                    Dim dtGeneral As DataTable = BaseDatos.AbrirSelect("SELECT TOP 1 V.ID VID, V.POSICIONSUPERIOR VPOSICIONSUPERIOR, V.POSICIONIZQUIERDA VPOSICIONIZQUIERDA, V.ALTO VALTO, V.ANCHO VANCHO, V.COLORFONDO VCOLORFONDO, V.COLORBORDE VCOLORBORDE, V.COLOREXTERNO VCOLOREXTERNO, V.CURVATURA VCURVATURA, T.ID TID, T.POSICIONSUPERIOR TPOSICIONSUPERIOR, T.POSICIONIZQUIERDA TPOSICIONIZQUIERDA, T.ALTO TALTO, T.ANCHO TANCHO, T.TEXTO TTEXTO, T.COLORFONDO TCOLORFONDO, T.COLORTEXTO TCOLORTEXTO, T.COLORBORDE TCOLORBORDE, T.CURVATURA TCURVATURA " & _
                                                                "FROM MENUFACIL M " & _
                                                                "INNER JOIN MENUFACILVENTANA V ON V.IDMENUFACIL = M.ID " & _
                                                                "LEFT JOIN MENUFACILTITULO T ON T.IDMENUFACIL = M.ID " & _
                                                                "WHERE M.ID = " & _id.ToString, 20)
                    ' The window comes through an inner join and is required, while the title
                    ' comes through a left join and is optional. With no window row this throws,
                    ' and the Catch below turns that into a false result.
                    If dtGeneral Is Nothing OrElse dtGeneral.Rows.Count < 1 OrElse dtGeneral.Rows(0).Item(0) Is DBNull.Value Then Throw New Exception("No se encuentra en BD la definición del Menú Fácil o este carece de un elemento ventana. Id del menú: " & _id.ToString & ".")
                    Dim colorBordeVentana As Color = If(dtGeneral.Rows(0)("VColorBorde") Is DBNull.Value, Nothing, _RgbAColor(dtGeneral.Rows(0)("VColorBorde")))
                    Dim colorExternoVentana As Color = If(dtGeneral.Rows(0)("VColorExterno") Is DBNull.Value, Nothing, _RgbAColor(dtGeneral.Rows(0)("VColorExterno")))
                    Dim curvaturaVentana As Integer = If(dtGeneral.Rows(0)("VCurvatura") Is DBNull.Value, -1, Math.Round(CType(dtGeneral.Rows(0)("VCurvatura"), Single), 0))
                    ' The window background needs no NULL check because _RgbAColor turns DBNull
                    ' into Color.Transparent. A NULL border or outer colour becomes Color.Empty
                    ' instead.
                    _ventana = New MenuFacilElementoVentana(CType(dtGeneral.Rows(0)("VId"), Integer), CType(dtGeneral.Rows(0)("VPosicionSuperior"), Single), CType(dtGeneral.Rows(0)("VPosicionIzquierda"), Single), CType(dtGeneral.Rows(0)("VAlto"), Single), CType(dtGeneral.Rows(0)("VAncho"), Single), _RgbAColor(dtGeneral.Rows(0)("VColorFondo")), colorBordeVentana, colorExternoVentana, curvaturaVentana)
                    If Not dtGeneral.Rows(0)("TId") Is DBNull.Value Then
                        'COMO NI SIQUIERA EL TÍTULO ES OBLIGATORIO ME TENGO QUE ASEGURAR DE QUE ESTÉ DEFINIDO ANTES DE CARGARLO.
                        Dim colorFondoTitulo As Color = If(dtGeneral.Rows(0)("TColorFondo") Is DBNull.Value, Nothing, _RgbAColor(dtGeneral.Rows(0)("TColorFondo")))
                        Dim colorTextoTitulo As Color = If(dtGeneral.Rows(0)("TColorTexto") Is DBNull.Value, Nothing, _RgbAColor(dtGeneral.Rows(0)("TColorTexto")))
                        Dim colorBordeTitulo As Color = If(dtGeneral.Rows(0)("TColorBorde") Is DBNull.Value, Nothing, _RgbAColor(dtGeneral.Rows(0)("TColorBorde")))
                        Dim curvaturaTitulo As Integer = If(dtGeneral.Rows(0)("TCurvatura") Is DBNull.Value, -1, Math.Round(CType(dtGeneral.Rows(0)("TCurvatura"), Single), 0))
                        ' A NULL title text becomes an empty string through ToString.
                        _titulo = New MenuFacilElementoTitulo(CType(dtGeneral.Rows(0)("TId"), Integer), CType(dtGeneral.Rows(0)("TPosicionSuperior"), Single), CType(dtGeneral.Rows(0)("TPosicionIzquierda"), Single), CType(dtGeneral.Rows(0)("TAlto"), Single), CType(dtGeneral.Rows(0)("TAncho"), Single), dtGeneral.Rows(0)("TTexto").ToString, colorFondoTitulo, colorTextoTitulo, colorBordeTitulo, curvaturaTitulo)
                    End If
                    'ACTUALIZAMOS LOS CHECKS.
                    dtGeneral = BaseDatos.AbrirSelect("SELECT ID, POSICIONSUPERIOR, POSICIONIZQUIERDA, TEXTO, COLORFONDO, COLORTEXTO, COLORBORDE, CURVATURA, SQLCARGA, SQLCLIC " & _
                                                      "FROM MENUFACILCHECK " & _
                                                      "WHERE IDMENUFACIL = " & _id.ToString, 20)
                    ' A menu with no checks still loads with an empty list. NULL SqlCarga or
                    ' SqlClic values become empty strings.
                    If dtGeneral IsNot Nothing Then
                        For Each drCheck As DataRow In dtGeneral.Rows
                            Dim colorFondo As Color = If(drCheck("ColorFondo") Is DBNull.Value, Nothing, _RgbAColor(drCheck("ColorFondo")))
                            Dim colorTexto As Color = If(drCheck("ColorTexto") Is DBNull.Value, Nothing, _RgbAColor(drCheck("ColorTexto")))
                            Dim colorBorde As Color = If(drCheck("ColorBorde") Is DBNull.Value, Nothing, _RgbAColor(drCheck("ColorBorde")))
                            Dim curvatura As Integer = If(drCheck("Curvatura") Is DBNull.Value, -1, Math.Round(CType(drCheck("Curvatura"), Single), 0))
                            _listaChecks.Add(New MenuFacilElementoCheck(CType(drCheck("Id"), Integer), CType(drCheck("PosicionSuperior"), Single), CType(drCheck("PosicionIzquierda"), Single), drCheck("Texto").ToString, colorFondo, colorTexto, colorBorde, curvatura, drCheck("SqlCarga").ToString, drCheck("SqlClic").ToString))
                        Next
                    End If
                    _cargado = True
                End If
            End If
        Catch ex As Exception
            ' Every exception ends up here: a failed query, a cast on a NULL required column or a
            ' non-hex colour. It is swallowed and shows only as a false result.
            _cargado = False
        End Try
        Return _cargado
    End Function

    ''' <summary>
    ''' MostradoAlInicio starts false on every construction, whatever the load result.
    ''' </summary>
    Public Sub New(ByVal primerVistazoAtributos As List(Of cPrimerVistazoAtributo), ByVal bd As _Comunes.cbasedatos)
        MyBase.New(bd)
        _cargado = Cargar(primerVistazoAtributos)
        _mostradoAlInicio = False
    End Sub

    ''' <summary>
    ''' Parses the string as base 16 into an Int32, which Color.FromArgb reads as AARRGGBB. So
    ''' "80FF0000" gives alpha 128 and red 255, while a six-digit "FF0000" leaves alpha at 0. DBNull
    ''' or an empty string gives Color.Transparent, and non-hex text throws.
    ''' </summary>
    Private Function _RgbAColor(ByVal rgb As Object) As Color
        Return If(rgb Is DBNull.Value OrElse String.IsNullOrEmpty(CStr(rgb)), Color.Transparent, Color.FromArgb(Convert.ToInt32(CStr(rgb), 16)))
    End Function

    ''' <summary>
    ''' Linear search over the loaded buttons. It returns Nothing when no button has that id or
    ''' nothing was loaded.
    ''' </summary>
    Public Function Boton(ByVal id As Integer) As MenuFacilElementoBoton
        For Each elementoBoton As MenuFacilElementoBoton In ListaBotones
            If elementoBoton.Id = id Then Return elementoBoton
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Same search over the checks, returning Nothing when no check has that id.
    ''' </summary>
    Public Function Check(ByVal id As Integer) As MenuFacilElementoCheck
        For Each elementoCheck As MenuFacilElementoCheck In ListaChecks
            If elementoCheck.Id = id Then Return elementoCheck
        Next
        Return Nothing
    End Function

#End Region

End Class
