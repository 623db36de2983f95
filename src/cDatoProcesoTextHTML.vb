Imports _Comunes
Imports _Comunes.cUtilArrays
Imports _Comunes.cUtilCadena
Imports _Comunes.cUtilDB
Imports Lvl.Com.cFileDir
Imports Lvl.Pw
Imports Lvl.Pw.cCfgKey
Imports System.DateTime
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.IO


<Serializable()> Public Class cDatoProcesoTextHTML
    Inherits cDatoProcesoTexto

    Protected Const INDICADOR_REFERENCIA_ADJUNTO_EMAIL As String = "cid:"
    Protected Const INDICADOR_REFERENCIA_IDENTIFICADOR_EMAIL As String = "<!--eMailAdjuntoEntrada="

#Region " CONSTRUCTOR "


    ''' <summary>
    ''' Constructor del objeto Dato de Proceso para un Campo Personalizado
    ''' </summary>
    ''' <param name="acom"></param>
    ''' <remarks></remarks>
    Sub New(ByVal acom As cComunArea, ByVal aTipo As eTipoCampoformulario)
        MyBase.New(acom, aTipo)
        Clave2URLTemporal = New Collection
        URLTemporal2Clave = New Collection
    End Sub

#End Region

#Region "SOBREESCRITURA DEL ENLACE A LAS IMAGENES"
    '##############################################################################################
    '
    '       ATENCION: 
    '
    '                NO BORRAR, de momento hay que reantenderlas
    ' 
    '##############################################################################################
    Public Function HTMLParaMostrar(ByVal C As cCatalogProcesoCampo_TxtHTML) As String
        HTMLParaMostrar = String.Empty
        Try

            '
            Dim mStrHtmlAManipular As String = String.Empty
            If Me.pObjValor Is Nothing Then : Return String.Empty : End If
            If Not TypeOf (Me.pObjValor) Is String Then
                Return Me.pObjValor.ToString()
            Else
                mStrHtmlAManipular = Me.pObjValor.ToString()
                If cUtilCadena.IsNull(mStrHtmlAManipular) Then : Return String.Empty : End If
            End If
            '
            ' Sustituir la referencia a los adjuntos del email
            If mStrHtmlAManipular.Contains(INDICADOR_REFERENCIA_IDENTIFICADOR_EMAIL) Then
                mStrHtmlAManipular = pSustituirPorEnlacesAFicherosAdjuntosEmail(mStrHtmlAManipular)
            End If
            ' 
            '   Sustituir las imagenes por enlaces relativos si al caso
            '
            ' 1. Obtenemos el catálogo del campo: CONFIGURACION&LIBRERIA
            '
            If C Is Nothing Then
                C = Me.IntentaEncontrarElCampo()
            End If
            '
            ' 2. Analizar si la configuración de la configuracion de la empresa y del catálogo del campo permite la sustitucion
            ' 
            '  Esta parte del codigo analiza si debe aplicar la sustitucion de los enlaces cid:file
            '  Por la ruta al almacen de adjuntos
            ' 
            If Not C Is Nothing Then
                ' '<img cid:80a01459933a928a397e0612e26248bc0.content_type.ascii"

                mStrHtmlAManipular = pSustituirPorEnlacesAFicherosAdjuntosCFImagen(mStrHtmlAManipular, "\'cid\:.*?\'")
                '
                mStrHtmlAManipular = pSustituirPorEnlacesAFicherosAdjuntosCFImagen(mStrHtmlAManipular, "\""cid\:.*?\""")
                '
                mStrHtmlAManipular = pSustituirPorEnlacesAFicherosAdjuntosCFImagen(mStrHtmlAManipular, "cid\:.*?[\s,\/,\>,\n]")
                '
            End If
            '
            mStrHtmlAManipular = pSustituirEnlacesProblematicos(mStrHtmlAManipular)
            ' Restituimos el valor manipulado de la cadena HTML
            '
            '
            HTMLParaMostrar = mStrHtmlAManipular
            '
            ' 
        Catch ex As Exception
            TrataError(ex, "HTMLParaMostrar", "", False)
            HTMLParaMostrar = Me.pObjValor
        End Try
        '

    End Function

    Protected Function pSustituirPorEnlacesAFicherosAdjuntosEmail(ByVal Cadena As String) As String
        Try
            '
            Const Pattern As String = "\<\!\-\-eMailAdjuntoEntrada\=.*?\-\-\>"
            Dim re As Regex = New Regex(Pattern), m As Match
            '<!--eMailAdjuntoEntrada=1009673-->
            '
            Dim mStrFinal As String = String.Empty
            Dim StrReferencia As String = String.Empty
            Dim idMail As String = String.Empty

            '
            m = re.Match(Cadena)
            While m.Success
                StrReferencia = m.Value
                idMail = m.Value.Replace(INDICADOR_REFERENCIA_IDENTIFICADOR_EMAIL, String.Empty).Replace("-->", String.Empty).Trim
                m = m.NextMatch
                '
                ' Aplicar el reemplazo a las imagenes
                '
                If IsNumeric(idMail) Then
                    '
                    ' Utilizar este Pattern para los atributos typo 'src="\'cid\:.*?\'"
                    Cadena = pSustituirPorEnlacesAFicherosAdjuntosEmailXPattern(Cadena, "\'cid\:.*?\'", idMail)
                    Cadena = pSustituirPorEnlacesAFicherosAdjuntosEmailXPattern(Cadena, "\""cid\:.*?\""", idMail)
                    Cadena = pSustituirPorEnlacesAFicherosAdjuntosEmailXPattern(Cadena, "cid\:.*?[\s,\/,\>,\n]", idMail)
                    pAddMarcadoresMAil(Cadena, idMail)
                End If
            End While
            '
            Return Cadena
            '
        Catch ex As Exception
            TrataError(ex, "pSustituirPorEnlacesAFicherosAdjuntosEmail", "", False)
        End Try
        Return Cadena

    End Function

    Protected Function pSustituirEnlacesProblematicos(ByVal Cadena As String) As String

        Cadena = pSustituirEnlacesProblematicosXPattern(Cadena, "(?i)\<img.*?\/\>")
        Cadena = pSustituirEnlacesProblematicosXPattern(Cadena, "(?i)\<iframe.*?\/\>")
        Cadena = pSustituirEnlacesProblematicosXPattern(Cadena, "(?i)\<script.*?\/\>")
        Cadena = pSustituirEnlacesProblematicosXPattern(Cadena, "(?i)\<embed.*?\/\>")
        Cadena = pSustituirEnlacesProblematicosXPattern(Cadena, "(?i)\<audio.*?\/\>")
        Cadena = pSustituirEnlacesProblematicosXPattern(Cadena, "(?i)\<input.*?\/\>")
        Cadena = pSustituirEnlacesProblematicosXPattern(Cadena, "(?i)\<source.*?\/\>")
        Cadena = pSustituirEnlacesProblematicosXPattern(Cadena, "(?i)\<track.*?\/\>")
        Cadena = pSustituirEnlacesProblematicosXPattern(Cadena, "(?i)\<video.*?\/\>")

        Return Cadena
    End Function
    Protected Function pSustituirEnlacesProblematicosXPattern(ByVal Cadena As String, ByVal Pattern As String) As String
        Try
            '
            Dim re As Regex = New Regex(Pattern), m As Match
            Dim mNuevaImagen As String = String.Empty
            '
            m = re.Match(Cadena)
            While m.Success
                Dim StrEtiqueta As String = m.Value
                Dim mTEString As Regex = New Regex("(?i)src\=\""\.\/.*?\"""), mTE As Match
                mTE = mTEString.Match(StrEtiqueta)
                If mTE.Success Then
                    Dim mSourceImagen As String = mTE.Value.Substring(5, mTE.Value.Length - 6)
                    '
                    '
                    If Not pIsvalidURL(mSourceImagen) Then
                        '
                        ' Si el recurso referenciado por el SRC apunta a un recurso con una ruta relativa hay que desactivarla
                        '
                        ' Sustituimos el SRC con un valor invalido por enlaces de pagina relativos, ya que no necesitamos referenciar a un recurso interno del sistema
                        mNuevaImagen = StrEtiqueta.Replace(mTE.Value, "src='#'")
                        '
                        Cadena = Cadena.Replace(StrEtiqueta, mNuevaImagen)
                    End If
                    m = m.NextMatch
                Else
                    ' 
                    '   A lo mejor el Atributo source que buscamos viene referenciado entre simples comillas 
                    ' 
                    mTEString = New Regex("(?i)src\=\'\..*?\'") : mTE = mTEString.Match(StrEtiqueta)
                    If mTE.Success Then
                        Dim mSourceImagen As String = mTE.Value.Substring(5, mTE.Value.Length - 6)
                        '
                        '
                        If Not pIsvalidURL(mSourceImagen) Then
                            '
                            ' Si el recurso referenciado por el SRC apunta a un recurso con una ruta relativa hay que desactivarla
                            '
                            ' Sustituimos el SRC con un valor invalido por enlaces de pagina relativos, ya que no necesitamos referenciar a un recurso interno del sistema
                            mNuevaImagen = StrEtiqueta.Replace(mTE.Value, "src='#'")
                            '
                            Cadena = Cadena.Replace(StrEtiqueta, mNuevaImagen)
                        End If
                        m = m.NextMatch
                    Else
                        ' 
                        '   A lo mejor el Atributo source que buscamos viene referenciado sin comillas 
                        ' 
                        mTEString = New Regex("(?i)src\=.*?[\s,\/,\>,\n]") : mTE = mTEString.Match(StrEtiqueta)
                        If mTE.Success Then
                            Dim mSourceImagen As String = mTE.Value.Substring(4, mTE.Value.Length - 5)
                            '
                            '
                            If Not pIsvalidURL(mSourceImagen) Then
                                '
                                ' Si el recurso referenciado por el SRC apunta a un recurso con una ruta relativa hay que desactivarla
                                '
                                ' Sustituimos el SRC con un valor invalido por enlaces de pagina relativos, ya que no necesitamos referenciar a un recurso interno del sistema
                                mNuevaImagen = StrEtiqueta.Replace(mTE.Value, "src='#'")
                                '
                                Cadena = Cadena.Replace(StrEtiqueta, mNuevaImagen)
                            End If
                            m = m.NextMatch
                        Else
                            ' 
                            '   No se que caso es, no se hace ninguna modificacion
                            ' 
                            m = m.NextMatch
                        End If
                    End If
                End If
            End While
            '
        Catch ex As Exception
            TrataError(ex, "pSustituirEnlacesProblematicos", "", False)
        End Try
        '
        Return Cadena
    End Function
    Protected Function pIsvalidURL(ByVal Cadena As String) As Boolean

        Cadena = Cadena.ToLower.Trim.Replace(" ", String.Empty).Replace("//", "/").Replace("//", "/")
        '
        If Cadena = "./" Then : Return False
        ElseIf Cadena.StartsWith("./") Then : Cadena = Cadena.Substring(2, Len(Cadena) - 2).Trim
        End If
        '
        If Cadena.StartsWith("/") Then : Cadena = Cadena.Substring(1, Len(Cadena) - 1).Trim()
        End If
        '
        If Cadena.StartsWith("?") Then
            Return False
            '
        ElseIf Cadena.StartsWith("&") Then
            Return False
            '
            ' Otras posibilidades
        ElseIf Cadena.StartsWith("default.aspx") Then
            Return False
            '
            ' Enlaces del WorkFlow (WFSGA)
        ElseIf Cadena.StartsWith("defaultnew.aspx") Then
            Return False
            '
        ElseIf Cadena.StartsWith("defdes.aspx") Then
            Return False
            '
        ElseIf Cadena.StartsWith("defmdt.aspx") Then
            Return False
            '
        ElseIf Cadena.StartsWith("defmdtin.aspx") Then
            Return False
            '
        ElseIf Cadena.StartsWith("deftk.aspx") Then
            Return False
            '
        ElseIf Cadena.StartsWith("defwscontrol.aspx") Then
            Return False
            ' 
        ElseIf Cadena.StartsWith("wfendsession.aspx") Then
            Return False
            '
        ElseIf Cadena.StartsWith("wfabandon.aspx") Then
            Return False
            '
            ' Enlaces a Catalago y Formularios de WF, y otros maestros
            '
        Else
            Return True
        End If
    End Function
    Protected Function pSustituirPorEnlacesAFicherosAdjuntosCFImagen(ByVal Cadena As String, ByVal Pattern As String) As String
        Dim mCFImagen As cCatalogProcesoCampo_TxtHTML
        Try
            '
            mCFImagen = Me.IntentaEncontrarElCampo()
            '
            '
            If mCFImagen Is Nothing Then : Return Cadena
            ElseIf Not mCFImagen.UsarAlmacenDeImagenes() Then : Return Cadena
            End If
            '
            Dim re As Regex = New Regex(Pattern), m As Match
            '
            Dim StrReferencia As String = String.Empty
            Dim NombreFichero As String = String.Empty
            ''
            m = re.Match(Cadena)
            While m.Success
                StrReferencia = m.Value
                NombreFichero = m.Value.Replace(INDICADOR_REFERENCIA_ADJUNTO_EMAIL, String.Empty).Replace("'", String.Empty).Replace("""", String.Empty).Replace(">", String.Empty).Replace("/", String.Empty).Trim
                ''
                '
                If Clave2URLTemporal.Contains(NombreFichero) Then
                    '
                    ' Hay que obtener el ID de FICHERO
                    Dim mURLTemporal As String = Clave2URLTemporal(NombreFichero)
                    Cadena = Cadena.Replace(INDICADOR_REFERENCIA_ADJUNTO_EMAIL & NombreFichero, mURLTemporal)
                    ''
                Else
                    '
                    ' Se resolvera el acceso utilizando la interface ASHX\WFApuntes.ashx
                    Dim mUrl As String = Get_Tmp_URLFrom_AlmacenDeFicherosAdjuntos(NombreFichero, mCFImagen)
                    If cUtilCadena.IsNull(mUrl) Then
                        ' Error al Obtener el ENLACE
                        m = m.NextMatch : Continue While
                        ''
                    Else
                        Cadena = Cadena.Replace(INDICADOR_REFERENCIA_ADJUNTO_EMAIL & NombreFichero, mUrl)
                    End If
                    ''
                End If
                ''
                m = m.NextMatch
            End While
            '
        Catch ex As Exception
            TrataError(ex, "pSustituirPorEnlacesAFicherosAdjuntosEmailXPattern", "", False)
        End Try
        '
        Return Cadena

    End Function
#End Region

#Region "Gestion de las imagenes"
    '############################################################
    '
    '       ATENCION: 
    '
    '                NO BORRAR, de momento hay que reantenderlas
    ' 
    '############################################################

    ''' <summary>
    ''' Coleccion para mantener las Url Temporales de acceso a los ficheros adjuntos en servidor
    ''' NOTA: Esta coleccion se debe vaciar despues de cargar el HTML en el DAtoProceso
    '''       De esta manera siempre que se cargen los datos y se MUESTRE el HTML se crearan y /o cargaran los ID's temporales
    '''       que despues se seran sustituidos por los valores reales en la BBDD
    ''' </summary>
    ''' <remarks>Es importante la vaciar Clave2URLTemporal y URLTemporal2Clave en el metodo LimpiarDato </remarks>
    Public Clave2URLTemporal As Collection
    Public URLTemporal2Clave As Collection

    Public Function Get_Tmp_URLFrom_AlmacenDeFicherosAdjuntos(ByVal NombreFichero As String, ByVal CF As cCatalogProcesoCampo_TxtHTML) As String
        Try
            Dim mSQL_GetFileIdAlmacenDeImagenes As String = String.Empty
            '
            If CF Is Nothing Then : CF = Me.IntentaEncontrarElCampo : If CF Is Nothing Then : Return String.Empty : End If : End If
            If CF Is Nothing Then : Return String.Empty
            End If
            '
            ' Establecer la busqueda en la biblioteca del formulario del APUNTE
            Dim mError As String = String.Empty
            '
            ' Obtener el Formulario
            Dim mMiFormularioImagen As cCatalogFormulario = CF.ObtenerFormularioAlmacenDeImagenes(mError)
            If mMiFormularioImagen Is Nothing Then
                MiCom.Log("Error:" & mError, "ERROR", "", "")
                Return String.Empty
            End If
            '
            '
            Dim NombreCampoFICHERO As String = CF.PropiedadesAvanzadas.ItemValueSTR("tinymce_img_campoform_sfile", String.Empty)
            '
            ' Creamos la SQuery
            '
            Dim q As cQueryGen = Me.NewQueryGen
            '
            ' El From es la tabla de datos del formulario
            q.Table = mMiFormularioImagen.TablaDatos
            ' En el Select seleccionamos las dos columnas, el ID y el campo BINARIO con la imagen
            q.Columnas.Add(New cQueryGen.cExpCol(mMiFormularioImagen.NbCampoID))
            q.Columnas.Add(New cQueryGen.cExpCol(NombreCampoFICHERO))
            '
            Dim mParamPID As cQueryGen.cParam = Nothing
            ' Añadir la Cond 1 : PID --> Para hacer referencia a la tabla IdDatos del Campo Formulario
            If IsNumeric(pMiFormulario.IdRegistroDatos) Then
                mParamPID = New cQueryGen.cParam("PID", CInt(pMiFormulario.IdRegistroDatos), cQueryGen.eTipoDato.Entero)
            Else
                mParamPID = New cQueryGen.cParam("PID", pMiFormulario.IdRegistroDatos, cQueryGen.eTipoDato.Cadena)
            End If
            ' Añadimos el WHERE : PID = @PID
            q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(mMiFormularioImagen.NombreColumnaPadreId,
                                                                 cQueryGen.eTipoCond.Igual,
                                                                 q.AddParam(mParamPID)))
            '
            ' Añadimos el AND entre la ultima condicion y la Condicion que viene mas abajo
            q.WhereCondition.Booleancond = cQueryGen.eBooleanCond.eAnd
            '
            ' Añadimos la Cond 2 : [NOMBRE_1_ml_CampoFichero] LIKE @PNLIKE
            q.WhereCondition.Condiciones.Add(New cQueryGen.cCond(NombreCampoFICHERO,
                                                                 cQueryGen.eTipoCond.Like,
                                                                 q.AddParam(New cQueryGen.cParam("PNLIKE", NombreFichero & ".%", cQueryGen.eTipoDato.Cadena))))
            '
            ' Añadimos al Debug
            q.DbgTipo = CDebugItem.eTipoCodigo.CodigoDB : q.DbgInfo = DbgInfo("Get_Tmp_URLFrom_AlmacenDeFicherosAdjuntos", {CF.MiFormulario.Nombre, CF.Nombre})
            '
            ' Ejecutar la select
            Dim s As cSelect_ = q.Build_And_Execute_Select()
            '
            If Not s.EOF Then
                '
                ' Obtenido el Id del fichero en la librería de documentos
                '
                Dim IDFichero As String = s.Campo(0).ToString()
                Dim NombreFicheroValidoWin As String = s.Campo(1).ToString()
                Dim NombreFicheroTmp As String = "inlineFile" & IDFichero & "-" & Me.Nombre & "_" & cUtilCadena.NormalizarCadenaParaNombreDeFichero(NombreFicheroValidoWin)
                Dim PathLocalFichero As String = MiCom.RutaFicherosTemporales & NombreFicheroTmp
                '
                If Not File.Exists(PathLocalFichero) Then
                    '
                    BaseDatos.LeerArchivo(mMiFormularioImagen.TablaDatos, NombreCampoFICHERO & "DATOS", "WHERE " & mMiFormularioImagen.NbCampoID & "=" & cUtilCadena.SQL(IDFichero, Not IsNumeric(IDFichero), -1), PathLocalFichero, -1)
                End If
                '
                Dim StrURLAccesoServidor As String = "./TmpFiles/".Replace("./", String.Empty) & NombreFicheroTmp
                Dim StrNombreFichero As String = Path.GetFileNameWithoutExtension(NombreFicheroValidoWin)
                '
                ' CReamos la Coleccion para ubicar el ID con la URL de acceso
                If Not URLTemporal2Clave.Contains(StrURLAccesoServidor) Then
                    URLTemporal2Clave.Add(StrNombreFichero, StrURLAccesoServidor)
                End If
                If Not Clave2URLTemporal.Contains(StrNombreFichero) Then
                    Clave2URLTemporal.Add(StrURLAccesoServidor, StrNombreFichero)
                End If
                ''
                Return StrURLAccesoServidor
                ''
            Else
                Return String.Empty
            End If
        Catch ex As Exception
            ' Error al Obtener el ENLACE
            TrataError(ex, "Get_Tmp_URLFrom_AlmacenDeFicherosAdjuntos", "", False)
            Return String.Empty
        End Try
    End Function

    Protected Sub pAddMarcadoresMAil(ByVal Cadena As String, ByVal IdMail As String)
        If cUtilCadena.IsNull(IdMail) Then : Return : ElseIf Not IsNumeric(IdMail) Then : Return : End If
        '
        '   /TwImagen/
        '
        Dim mUrlPath As String = MiCom.Get_ConfigValue2String("CONFIG_TEXTHTML_INLINE_MAIL_FILES", "BDPLAN")
        If mUrlPath.StartsWith("/") Then : mUrlPath = mUrlPath.Substring(1, Len(mUrlPath) - 1) : End If
        mUrlPath &= IIf(mUrlPath.EndsWith("/"), String.Empty, "/") & IdMail & "/"
        '
        '
        '
        Dim Pattern As String = mUrlPath.Replace("/", "\/") & ".*?[\s,\/,\>,\n]"
        Dim re As Regex = New Regex(Pattern), m As Match
        '
        Dim StrReferencia As String = String.Empty
        Dim NombreFicheroPrimitivo As String = String.Empty
        '
        Dim mEnlaceLocal As String = String.Empty
        '
        m = re.Match(Cadena)
        While m.Success
            StrReferencia = m.Value
            NombreFicheroPrimitivo = m.Value.Replace(mUrlPath, String.Empty).Replace("'", String.Empty).Replace("""", String.Empty).Replace(">", String.Empty).Replace("/", String.Empty).Trim
            mEnlaceLocal = mUrlPath & NombreFicheroPrimitivo
            Dim mfileinfo As FileInfo = New FileInfo(NombreFicheroPrimitivo)
            '
            ' Quitamos la extension del nombre
            NombreFicheroPrimitivo = NombreFicheroPrimitivo.Replace(mfileinfo.Extension, String.Empty)
            If Not Clave2URLTemporal.Contains(NombreFicheroPrimitivo) Then : Clave2URLTemporal.Add(mEnlaceLocal, NombreFicheroPrimitivo) : End If
            If Not URLTemporal2Clave.Contains(mEnlaceLocal) Then : URLTemporal2Clave.Add(NombreFicheroPrimitivo, mEnlaceLocal) : End If
            '
            m = m.NextMatch
        End While
        ''
    End Sub

    Protected Function pSustituirPorEnlacesAFicherosAdjuntosEmailXPattern(ByVal Cadena As String, ByVal Pattern As String, ByVal IdMail As String) As String
        Try
            '
            If cUtilCadena.IsNull(IdMail) Then : Return Cadena
            ElseIf Not IsNumeric(IdMail) Then : Return Cadena
            End If
            '
            Dim re As Regex = New Regex(Pattern), m As Match
            'I<img cid:80a01459933a928a397e0612e26248bc0.content_type.ascii"
            'I<img src="../../ImageServer/Mail/001/009/526/80a01459933a928a397e0612e26248bc0.content_type.ascii" 
            '
            Dim StrReferencia As String = String.Empty
            Dim NombreFicheroPrimitivo As String = String.Empty
            '
            m = re.Match(Cadena)
            While m.Success
                StrReferencia = m.Value
                NombreFicheroPrimitivo = m.Value.Replace(INDICADOR_REFERENCIA_ADJUNTO_EMAIL, String.Empty).Replace("'", String.Empty).Replace("""", String.Empty).Replace(">", String.Empty).Replace("/", String.Empty).Trim
                ''
                If Clave2URLTemporal.Contains(NombreFicheroPrimitivo) Then
                    '
                    ' Hay que obtener el ID de FICHERO
                    Dim mURLTemporal As String = Clave2URLTemporal(NombreFicheroPrimitivo)
                    Cadena = Cadena.Replace(INDICADOR_REFERENCIA_ADJUNTO_EMAIL & NombreFicheroPrimitivo, mURLTemporal)
                    ''
                Else
                    '
                    Dim mEnlaceLocal As String = pGetRutaAdjunto(IdMail, NombreFicheroPrimitivo)
                    If Not cUtilCadena.IsNull(mEnlaceLocal) Then
                        Cadena = Cadena.Replace(INDICADOR_REFERENCIA_ADJUNTO_EMAIL & NombreFicheroPrimitivo, mEnlaceLocal)
                        If Not URLTemporal2Clave.Contains(mEnlaceLocal) Then : URLTemporal2Clave.Add(NombreFicheroPrimitivo, mEnlaceLocal) : End If
                        If Not Clave2URLTemporal.Contains(NombreFicheroPrimitivo) Then : Clave2URLTemporal.Add(mEnlaceLocal, NombreFicheroPrimitivo) : End If
                    End If
                    ''
                End If
                ''
                m = m.NextMatch
            End While
            '
        Catch ex As Exception
            TrataError(ex, "pSustituirPorEnlacesAFicherosAdjuntosEmailXPattern", "", False)
        End Try
        '
        Return Cadena
    End Function
    ' 
    Protected Function pGetRutaAdjunto(ByVal idMail As String, ByVal StrFinal As String) As String
        Dim mRutaOrigen As String = MiCom.Get_ConfigValue2String("CONFIG_TEXTHTML_INLINE_MAIL_FILES", "BDPLAN")
        If mRutaOrigen.ToUpper.Trim = "BDPLAN" Then
            Return pGetRutaAdjunto_BDPLAN(idMail, StrFinal)
        Else
            Return pGetRutaAdjunto_PATH(idMail, StrFinal, mRutaOrigen.Trim)
        End If
    End Function
    Protected Function pGetRutaAdjunto_BDPLAN(ByVal idMail As String, ByVal StrFinal As String) As String
        '
        Dim q As cQueryGen = Me.NewQueryGen
        '
        q.Columnas.Add(New cQueryGen.cExpCol("ID"))
        q.Columnas.Add(New cQueryGen.cExpCol("NOMBRE"))
        q.Columnas.Add(New cQueryGen.cExpCol("'I'", "IO"))
        q.Table = "EMAILADJUNTOENTRADA"
        '
        q.WhereCondition.Booleancond = cQueryGen.eBooleanCond.eAnd
        q.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("EMAIL=" & idMail))
        q.WhereCondition.Condiciones.Add(New cQueryGen.cCond("NOMBRE", cQueryGen.eTipoCond.Like, New cQueryGen.cExp(cUtilCadena.SQL(StrFinal & "%", True, -1))))
        '
        Dim q2 As cQueryGen = Me.NewQueryGen
        q2.Columnas.Add(New cQueryGen.cExpCol("ID"))
        q2.Columnas.Add(New cQueryGen.cExpCol("NOMBREADJUNTO"))
        q2.Columnas.Add(New cQueryGen.cExpCol("'O'", "IO"))
        q2.Table = "EMAILADJUNTOSALIENTE"
        '
        q2.WhereCondition.Booleancond = cQueryGen.eBooleanCond.eAnd
        q2.WhereCondition.Condiciones.Add(cQueryGen._Str2SimpleCond("EMAIL=" & idMail))
        q2.WhereCondition.Condiciones.Add(New cQueryGen.cCond("NOMBREADJUNTO", cQueryGen.eTipoCond.Like, New cQueryGen.cExp(cUtilCadena.SQL(StrFinal & "%", True, -1))))
        '
        Dim SqlUnioAdjuntosEM_MA As String = q.Build_SQL.Query & vbCrLf & " UNION " & q2.Build_SQL.Query
        Dim st As New cSelect_(BaseDatos, SqlUnioAdjuntosEM_MA)
        '
        If st.EOF = False Then
            ' <img src="./TmpFiles/cid1009667_acrobat.gif" alt="" align="middle">
            Dim NombreFicheroTmp As String = "cid" & idMail & "_" & st.Campo("NOMBRE").ToString()
            Dim IDFichero As String = st.Campo("ID").ToString()
            Dim Tabla As String = IIf(st.Campo("IO").ToString() = "I", "EMAILADJUNTOENTRADA", "EMAILADJUNTOSALIENTE")
            Dim Columna As String = IIf(st.Campo("IO").ToString() = "I", "DATOS", "NOMBREADJUNTODATOS")
            Dim PathLocalFichero As String = MiCom.RutaFicherosTemporales & cUtilCadena.NormalizarCadenaParaNombreDeFichero(NombreFicheroTmp)
            '
            If Not File.Exists(PathLocalFichero) Then
                BaseDatos.LeerArchivo(Tabla, Columna, "WHERE Id=" & IDFichero, PathLocalFichero, -1)
            End If
            '       <img align="middle" alt="" src="./TmpFiles/cid1009667_acrobat.gif">
            Return "./TmpFiles/".Replace("./", String.Empty) & cUtilCadena.NormalizarCadenaParaNombreDeFichero(NombreFicheroTmp)
            '
        Else
            Return String.Empty
        End If
    End Function
    ' 
    Protected Function pGetRutaAdjunto_PATH(ByVal idMail As String, ByVal StrFinal As String, ByVal UrlPath As String) As String
        '
        '%UrlPath%/$IDMail%/%StrFinal.*.*%
        '
        Dim mPathRelativo As String = UrlPath & IIf(UrlPath.EndsWith("/"), String.Empty, "/") & idMail
        If mPathRelativo.StartsWith("/") Then : mPathRelativo = mPathRelativo.Substring(1, mPathRelativo.Length - 1)
        End If
        Dim mPathAbsoluto As String = MiCom.SessionAppPath & IIf(MiCom.SessionAppPath.EndsWith("\"), String.Empty, "\") & mPathRelativo.Replace("/", "\").Replace("\\", "\")
        '
        ' 
        ' 
        If Not IO.Directory.Exists(mPathAbsoluto) Then
            ' No existe el Path de acceso a los ficheros adjuntos del email, obtenemos los datos de la BBDD
            Return pGetRutaAdjunto_BDPLAN(idMail, StrFinal)
            '
        Else
            Dim myFicheros As String() = IO.Directory.GetFiles(mPathAbsoluto, StrFinal & ".*")
            If myFicheros Is Nothing OrElse myFicheros.Length <= 0 Then
                ' No existe en el directorio, no lo podemos enlazar, obtenemos los datos de la BBDD
                Return pGetRutaAdjunto_BDPLAN(idMail, StrFinal)
                '
            Else
                Dim myfile As FileInfo = New FileInfo(myFicheros(0))
                Return mPathRelativo & "/" & myfile.Name
            End If
            ' 
        End If
        '
    End Function
#End Region

#Region "RestituirHTMLParaGuardar"
    Public Function RestituirHTMLParaGuardar(ByVal CadenaEnEditorDecodigo As String) As String
        Try
            If cUtilCadena.IsNull(CadenaEnEditorDecodigo) Then : Return CadenaEnEditorDecodigo
            ElseIf Clave2URLTemporal Is Nothing Then : Return CadenaEnEditorDecodigo
            End If
            '
            For Each Clave In Clave2URLTemporal
                Dim URL As String = CStr(Clave)
                If URLTemporal2Clave.Contains(URL) Then
                    Dim NombreFichero As String = URLTemporal2Clave(URL)
                    If CadenaEnEditorDecodigo.Contains(URL) Then
                        CadenaEnEditorDecodigo = CadenaEnEditorDecodigo.Replace(URL, INDICADOR_REFERENCIA_ADJUNTO_EMAIL & NombreFichero)
                    End If
                End If
            Next
            '
            RestituirHTMLParaGuardar = CadenaEnEditorDecodigo
        Catch ex As Exception
            TrataError(ex, "RestituirHTMLParaGuardar", "", False)
            Return CadenaEnEditorDecodigo
        End Try
    End Function
#End Region


    ''' <summary>
    ''' Sobreescribir si es necesario
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub LimpiarDato()
        MyBase.LimpiarDato()
        Clave2URLTemporal = New Collection
        URLTemporal2Clave = New Collection
    End Sub


    Public Overrides Property ObjValor() As Object
        Get
            Return MyBase.ObjValor
        End Get
        Set(ByVal value As Object)
            MyBase.ObjValor = value
            If value Is System.DBNull.Value Or value Is Nothing OrElse cUtilCadena.IsNull(CStr(value)) Then
                ' Borramos la ReferenciaTemporales()
                Clave2URLTemporal = New Collection
                URLTemporal2Clave = New Collection
            End If
        End Set
    End Property

    Public Overrides Function CreateColumn(ByVal MiTipoDato As cCatalogFormularioTipoDatos, ByVal MiTabla As String, ByVal noseusa As Integer, ByVal Null As Boolean) As Boolean
        Dim SQLTipoDDL As String = MiTipoDato.TipoSQL()
        If cUtilCadena.IsNull(SQLTipoDDL) Then
            SQLTipoDDL = BaseDatos.Declare_TEXT_Column()
        End If
        If SQLTipoDDL Like "*CHAR*" And Not SQLTipoDDL Like "*(*)" Then
            SQLTipoDDL &= "(255)"
        End If
        BaseDatos.AddColumn(pMiFormulario.TablaDatos, fColumnName, SQLTipoDDL, Null)
        Return True
    End Function

End Class
