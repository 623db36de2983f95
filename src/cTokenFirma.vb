' Represents a signing-request token: shared factories write new rows to SYS_TOKENACCESOS, and
' instance members read such a row back and restrict the inherited token behaviour. Each factory
' turns one or more cDatosFirmaXDocumento entries into a `<docs>…</docs>` XML string stored in
' ACCION. The expiry is the FIRMAELEC_Duracion_seg option in seconds, or 60 by default. LoadByRow
' must succeed before pAuxValidarAccion runs, because it is the only place DocumentosParaFirma is
' assigned. Validation then requires at least one document and a real column for each table/column
' pair.
Imports _Comunes.cSubTiposObjetoComunes
'''<summary>Clase para generar peticiones de firmar documentos</summary>
<Serializable()>
Public Class cTokenFirma : Inherits cToken
    ''' <summary>
    ''' Latches to True the first time NumeroDeAccesos is set to zero or below; after that the
    ''' setter ignores every assignment.
    ''' </summary>
    Protected pUtilizado As Boolean = False
    ''' <summary>
    ''' Assigned only in LoadByRow, built from the loaded Accion.
    ''' </summary>
    Public DocumentosParaFirma As cDatosFirmaXDocumentoS

#Region "Sobrecargas"


    Public Sub New(ByVal aCom As cComunArea, aToken As String)
        MyBase.New(aCom, aToken)
    End Sub
    ''' <summary>
    ''' Returns Nunca whatever pAutenticar holds, even though LoadByRow sets that field to
    ''' TokenParametros.
    ''' </summary>
    Public Overrides ReadOnly Property Autenticar As cToken.TiposDeAutenticacion
        Get
            Return cToken.TiposDeAutenticacion.Nunca
        End Get
    End Property
    ''' <summary>
    ''' Never reports more than one access. A stored 5 reads as 1, while 0 or -1 is returned
    ''' unchanged.
    ''' </summary>
    Public Overrides Property NumeroDeAccesos() As Integer
        Get
            If pNumeroDeAccesos > 0 Then
                Return (1)
            Else
                Return (pNumeroDeAccesos)
            End If
        End Get
        Set(ByVal value As Integer)
            ' Once a value of 0 or less is accepted, the count is frozen. Setting 0 then 3 leaves
            ' 0, and the getter keeps returning 0.
            If pUtilizado = False Then
                If value <= 0 Then
                    pUtilizado = True
                End If
                pNumeroDeAccesos = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Always False, independent of pAccesoCompleto.
    ''' </summary>
    Public Overrides ReadOnly Property AccesoCompleto As Boolean
        Get
            Return False
        End Get
    End Property

    Private _IdValor As String
    Private Property IdValor() As String
        Get
            Return _IdValor
        End Get
        Set(ByVal value As String)
            _IdValor = value
        End Set
    End Property
    ''' <summary>
    ''' Signature-specific state is applied only after the base loader succeeds. Any exception is
    ''' passed to TrataError and reported as False.
    ''' </summary>
    Public Overrides Function LoadByRow(ByVal Sel As _Comunes.cSelect_, ByRef aErrcode As String) As Boolean
        Try
            If MyBase.LoadByRow(Sel, aErrcode) = False Then
                Return (False)
            End If
            pAutenticar = TiposDeAutenticacion.TokenParametros
            ' Writes the field directly, which bypasses the setter's latch. The cap to 1 matches
            ' the getter, so a stored -1 stays -1.
            If pNumeroDeAccesos > 0 Then
                pNumeroDeAccesos = 1
            End If
            ' Clears the associated id and label so a signing token is never bound to another
            ' record.
            IdAsociado = String.Empty
            IdEtiqueta = String.Empty
            pAccesoCompleto = False
            ' Parsed from Accion together with MiCom. It replaces any previous document list on
            ' each successful load.
            DocumentosParaFirma = New cDatosFirmaXDocumentoS(MiCom, Accion)
            Return (True)
        Catch ex As Exception
            TrataError(ex, "LoadByRow", "", False)
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' On failure, Mensaje holds either the raw error code or the translated text followed by the
    ''' offending column in brackets.
    ''' </summary>
    Protected Overrides Function pAuxValidarAccion(ByRef Mensaje As String) As Boolean
        'Los campos existen? 
        If DocumentosParaFirma.ColeccionDeDocumentos.Count <= 0 Then
            Mensaje = ErrCode_FaltaInfoDocFirma
            Return (False)
        End If
        'si es un archivo
        Dim aTablasVisitadas As New Collection
        For Each Documento As cDatosFirmaXDocumento In DocumentosParaFirma.ColeccionDeDocumentos
            ' The key is the table plus the signature-data column, lower-cased and trimmed, so each
            ' such pair is checked against the database once, whatever its case or spacing.
            Dim aClave As String = Documento.NBTabla.ToLower.Trim & "+" & Documento.NBColumnaDatosFirma.ToLower.Trim
            ' Example: documents on "Docs"/"Firma " and "docs"/"firma" both give "docs+firma", so
            ' ExisteColumna runs once. The first missing column stops validation.
            If (aTablasVisitadas.Contains(aClave)) = False Then
                If (BaseDatos.ExisteColumna(Documento.NBColumnaDatosFirma, Documento.NBTabla)) = False Then
                    Mensaje = MiCom.GetWord( _
                        ErrCode_CampoNosoportaFirma _
                        ) & " [" & Documento.NBColumnaDatosFirma & "]"
                    Return (False)
                End If
                ' The key is passed as both item and key so that Contains can find it on later
                ' iterations.
                aTablasVisitadas.Add(aClave, aClave)
            End If
        Next
        Return (True)
    End Function
#End Region

#Region "Metodos de Clase"
    '''<summary>Genera un token de firma para firmar un documento</summary>
    Public Shared Function CrearTokenFirmaArchivo( _
                                            ByRef aCom As cComunArea, _
                                            ByVal IdValor As String, ByVal PadreIdValor As String, _
                                            ByVal NBTabla As String, ByVal NBColumnaId As String, ByVal NBColumnaPadreId As String, _
                                            ByVal NBColumnaArchivo As String, ByVal NBColumnaNombreArchivo As String, ByVal NBColumnaDatosFirma As String _
                                               ) As String
        ' Builds the descriptor for the single document from the table, column names and row ids
        ' passed in.
        Dim aFirmar As New cDatosFirmaXDocumento(aCom, NBTabla, NBColumnaArchivo, _
              NBColumnaNombreArchivo, _
              NBColumnaDatosFirma, _
              NBColumnaId, NBColumnaPadreId, _
              IdValor, PadreIdValor)
        ' Even a single document is wrapped in the same `<docs>` root the multi-document factory
        ' uses, so one parser handles both forms.
        Dim ParamStr As String = "<docs>" & aFirmar.Datosfirma2strXML & "</docs>"
        Dim sDuracion As String = aCom.GetOpcionValue( _
              "FIRMAELEC_Duracion_seg" _
             )
        ' Falls back to 60 seconds when the option is null or not numeric. A numeric value is
        ' converted with CInt, so "90.6" becomes 91, and a value beyond Integer range throws here.
        Dim Duracion_Firma As Integer = 60
        If _Comunes.cUtilCadena.IsNull(sDuracion) = False And IsNumeric(sDuracion) = True Then
            Duracion_Firma = CInt(sDuracion)
        End If
        ' The new GUID is both the TOKEN column and the return value, so the caller gets the key
        ' of the row inserted below.
        Dim aToken As String = aCom.BaseDatos.NewGUID()
        Dim AQuery As _Comunes.cQueryGen = aCom.BaseDatos.NewQueryGenerator()
        AQuery.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.insert
        AQuery.Table = "SYS_TOKENACCESOS"
        AQuery.Values.Add(New _Comunes.cQueryGen.cParam2Insert( _
                "PT", aToken, _Comunes.cQueryGen.eTipoDato.cadena, _
                "TOKEN") _
            )
        AQuery.Values.Add(New _Comunes.cQueryGen.cParam2Insert( _
                "PCONTRATO", aCom.MiContratoId, _Comunes.cQueryGen.eTipoDato.numero, _
                "CONTRATO") _
            )
        AQuery.Values.Add(New _Comunes.cQueryGen.cParam2Insert( _
                  "PAUTENTICAR", 3, _Comunes.cQueryGen.eTipoDato.numero, _
                  "AUTENTICAR") _
              )
        AQuery.Values.Add(New _Comunes.cQueryGen.cParam2Insert( _
                  "PACCESOCOMPLETO", 0, _Comunes.cQueryGen.eTipoDato.numero, _
                  "ACCESOCOMPLETO") _
              )
        AQuery.Values.Add(New _Comunes.cQueryGen.cParam2Insert( _
           "PHABILITADO", 1, _Comunes.cQueryGen.eTipoDato.numero, _
           "HABILITADO") _
       )
        ' This factory stores -1 accesses, while CrearTokenFirma stores 1. When loaded, -1 is not
        ' capped and is reported as -1.
        AQuery.Values.Add(New _Comunes.cQueryGen.cParam2Insert( _
                    "PNUMERODEACCESOS", -1, _Comunes.cQueryGen.eTipoDato.numero, _
                    "NUMERODEACCESOS") _
                )
        ' FECHAALTA and the expiry both come from the GETDATE expression in the query, not from
        ' the application clock.
        AQuery.Values.Add(New _Comunes.cQueryGen.cParam2Insert_Expr( _
                    New _Comunes.cQueryGen.cExpFuncion("GETDATE"), _
                    "FECHAALTA") _
                )
        ' Expiry is ADD_SECOND(duration, GETDATE()). With the default 60, the token lapses one
        ' minute after FECHAALTA.
        Dim aDeCaducidad As New _Comunes.cQueryGen.cExpFuncion("ADD_SECOND")
        aDeCaducidad.ParametrosDeFuncion.Add(New _Comunes.cQueryGen.cExp(Duracion_Firma))
        aDeCaducidad.ParametrosDeFuncion.Add(New _Comunes.cQueryGen.cExpFuncion("GETDATE"))
        AQuery.Values.Add(New _Comunes.cQueryGen.cParam2Insert_Expr( _
                    aDeCaducidad, "FECHACADUCIDAD") _
                )
        ' The XML document list goes into ACCION, which LoadByRow later turns into
        ' DocumentosParaFirma.
        AQuery.Values.Add(New _Comunes.cQueryGen.cParam2Insert( _
                    "PPARAM", ParamStr, _Comunes.cQueryGen.eTipoDato.cadena, _
                    "ACCION") _
                )
        AQuery.DbgTipo = _Comunes.CDebugItem.eTipoCodigo.consulta
        AQuery.DbgInfo = "cTokenFirma|CrearTokenFirmaArchivo(" & aToken & ")"
        ' No Try block here, so an insert failure propagates to the caller and no token is
        ' returned.
        AQuery.Build_And_Execute_Insert()
        Return (aToken)
    End Function
    '''<summary>Genera un token de firma para firmar varios documentos</summary>
    Public Shared Function CrearTokenFirma(ByRef aCom As cComunArea, ByVal ColeccionFicherosFirma As Collection) As String
        ' A missing or empty collection inserts nothing and returns an empty string instead of a
        ' token.
        If (ColeccionFicherosFirma Is Nothing) OrElse ColeccionFicherosFirma.Count <= 0 Then Return (String.Empty)
        'Generar la cadena con XML
        Dim ParamStr As New Text.StringBuilder("<docs>")
        ' Every item is cast to cDatosFirmaXDocumento; any other item type raises
        ' InvalidCastException before a row is written.
        For Each x As cDatosFirmaXDocumento In ColeccionFicherosFirma
            ParamStr.Append(x.Datosfirma2strXML())
        Next
        ParamStr.Append("</docs>")
        ' Duracion token
        Dim sDuracion As String = aCom.GetOpcionValue( _
              "FIRMAELEC_Duracion_seg" _
             )
        ' Same duration rule as CrearTokenFirmaArchivo: 60 seconds unless the option holds a
        ' numeric value.
        Dim Duracion_Firma As Integer = 60
        If _Comunes.cUtilCadena.IsNull(sDuracion) = False And IsNumeric(sDuracion) = True Then
            Duracion_Firma = CInt(sDuracion)
        End If
        'inserto el token
        Dim aToken As String = aCom.BaseDatos.NewGUID()
        Dim AQuery As _Comunes.cQueryGen = aCom.BaseDatos.NewQueryGenerator()
        AQuery.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.insert
        AQuery.Table = "SYS_TOKENACCESOS"
        AQuery.Values.Add(New _Comunes.cQueryGen.cParam2Insert( _
                "PT", aToken, _Comunes.cQueryGen.eTipoDato.cadena, _
                "TOKEN") _
            )
        AQuery.Values.Add(New _Comunes.cQueryGen.cParam2Insert( _
                "PCONTRATO", aCom.MiContratoId, _Comunes.cQueryGen.eTipoDato.numero, _
                "CONTRATO") _
            )
        AQuery.Values.Add(New _Comunes.cQueryGen.cParam2Insert( _
                  "PAUTENTICAR", 3, _Comunes.cQueryGen.eTipoDato.numero, _
                  "AUTENTICAR") _
              )
        AQuery.Values.Add(New _Comunes.cQueryGen.cParam2Insert( _
                  "PACCESOCOMPLETO", 0, _Comunes.cQueryGen.eTipoDato.numero, _
                  "ACCESOCOMPLETO") _
              )
        AQuery.Values.Add(New _Comunes.cQueryGen.cParam2Insert( _
           "PHABILITADO", 1, _Comunes.cQueryGen.eTipoDato.numero, _
           "HABILITADO") _
       )
        ' One access, unlike the -1 stored by the single-document factory.
        AQuery.Values.Add(New _Comunes.cQueryGen.cParam2Insert( _
                    "PNUMERODEACCESOS", 1, _Comunes.cQueryGen.eTipoDato.numero, _
                    "NUMERODEACCESOS") _
                )
        AQuery.Values.Add(New _Comunes.cQueryGen.cParam2Insert_Expr( _
                    New _Comunes.cQueryGen.cExpFuncion("GETDATE"), _
                    "FECHAALTA") _
                )
        ' Expiry is computed the same way as in CrearTokenFirmaArchivo: duration seconds added to
        ' the query's GETDATE.
        Dim aDeCaducidad As New _Comunes.cQueryGen.cExpFuncion("ADD_SECOND")
        aDeCaducidad.ParametrosDeFuncion.Add(New _Comunes.cQueryGen.cExp(Duracion_Firma))
        aDeCaducidad.ParametrosDeFuncion.Add(New _Comunes.cQueryGen.cExpFuncion("GETDATE"))
        AQuery.Values.Add(New _Comunes.cQueryGen.cParam2Insert_Expr( _
                    aDeCaducidad, "FECHACADUCIDAD") _
                )
        AQuery.Values.Add(New _Comunes.cQueryGen.cParam2Insert( _
                    "PPARAM", ParamStr, _Comunes.cQueryGen.eTipoDato.cadena, _
                    "ACCION") _
                )
        AQuery.DbgTipo = _Comunes.CDebugItem.eTipoCodigo.consulta
        AQuery.DbgInfo = "cTokenFirma|CrearTokenFirma(" & aToken & ")"
        ' The token is returned only after the insert has executed.
        AQuery.Build_And_Execute_Insert()
        Return (aToken)
    End Function

#End Region


End Class
