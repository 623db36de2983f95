' Keeps track of which contracts have signed a stored document, as a small XML text of firma
' elements kept in a column of the document's own table row. cDatosFirmaXDocumento finds that row
' through table, column and id names. Its Load reads the file name, the file's byte length and the
' signature XML, and ActualizaDatosFirmaContrato appends a firma element and writes the whole XML
' back to the same row. cDatosFirmaXContrato turns one firma element into fields.
' cDatosFirmaXDocumentoS carries a set of document locators to and from a docs XML text, keyed by
' clave so each locator appears once.
Imports _Comunes

<Serializable()>
Public Class cDatosFirmaXContrato
  Public Contrato As String
  Public Identificador As String
  Public Nombre As String
  Public Fecha As _Comunes.CAlvavexFecha
  Public Resultado As Integer
  Public Mensaje As String

  Public VersionDatosFirma As Integer = 0

  Public Const RootFirmaS As String = "firmas"
  Public Const RootFirma = "firma"

  ''' <summary>
  ''' Attribute names of a firma element. ListaFirmantes, DatosFirmaXContrato and
  ''' ActualizaDatosFirmaContrato write the same names as literals, so a rename here must be
  ''' repeated there.
  ''' </summary>
  Public Const AtContratoFirmante As String = "cont"
  Public Const AtIdentifFirmante As String = "id"
  Public Const AtNombreFirmante As String = "nb"
  Public Const AtFecha As String = "fch"
  Public Const AtMensaje As String = "msj"
  Public Const AtResultado As String = "res"

  Public Function LoadXNodo(ByVal Nodo As System.Xml.XmlNode) As Boolean
    ' Contract, identifier and name are lowercased and trimmed, so keys built from Contrato, as in
    ' ListaFirmantes, are lowercase even when the stored cont attribute is not; Mensaje below is
    ' kept as written.
    Contrato = cUtilXML.strAttribute(Nodo, AtContratoFirmante, "").ToLower.Trim
    Identificador = cUtilXML.strAttribute(Nodo, AtIdentifFirmante, "").ToLower.Trim
    Nombre = cUtilXML.strAttribute(Nodo, AtNombreFirmante, "").ToLower.Trim
    Fecha = New _Comunes.cALVAVEXFecha(cUtilXML.strAttribute(Nodo, AtFecha, ""), "dd/MM/yyyy")
    Mensaje = cUtilXML.strAttribute(Nodo, AtMensaje, "")
    ' A missing res becomes 0, which the readers in cDatosFirmaXDocumento treat as not signed.
    Resultado = cUtilXML.IntAttribute(Nodo, AtResultado, 0)
    ' Always returns True, so callers that test the result never see a failure from here.
    Return True
  End Function 'Nodo xml:"<firma cont='Mediador1' id='ID1' nb='Nombre' fch='20130507101000' msj='ok' res='1'/>"


End Class
'=============================================================================================================
'=============================================================================================================
<Serializable()>
Public Class cDatosFirmaXDocumento
  Inherits cClaseBaseConCCom
  'tabla temporal para la foto de datos enviados a firma
  'padreid,fofichero,nbfichero,idpersonal,dlfichero
  Public Const RootDocumentoS As String = "docs"
  ''' <summary>
  ''' Element and attribute names of the locator XML. The node constructor reads them through these
  ''' constants while Datosfirma2strXML writes them as literals, so both must agree for a round
  ''' trip.
  ''' </summary>
  Public Const RootDocumento As String = "doc"
  Public Const AtrNombreTabla As String = "nbtab"
  Public Const AtrNombreColumnaFichero As String = "nbcolf"
  Public Const AtrNombreColumnaNombre As String = "nbcolnf"
  Public Const AtrNombreColumnaFirma As String = "nbcoldf"
  Public Const AtrNombreColumnaId As String = "nbcolid"
  Public Const AtrNombreColumnaPadreid As String = "nbcolpid"
  Public Const AtrNombreColumnaMics As String = "value"
  Public Const AtrPadreidValue As String = "pid"
  Public Const AtrIdValue As String = "id"

  ''' <summary>
  ''' Used as the table and column names of the queries in Load and ActualizaDatosFirmaContrato,
  ''' whereas IDValue is passed as a query parameter.
  ''' </summary>
  Public NBTabla As String
  Public NBColumnaFichero As String
  Public NBColumnaNBFichero As String
  Public NBColumnaDatosfirma As String
  Public NBColumnaID As String
  Public NBColumnaPadreId As String
  Public IDValue As String
  Public PadreIDValue As String

  ''' <summary>
  ''' Filled by LoadXRow. DLFichero stays 0 until a row with a positive file length is read, which
  ''' is what Isnull tests.
  ''' </summary>
  Public NombreFichero As String
  Public DLFichero As Integer = 0
  ''' <summary>
  ''' Parsed signature XML. XmlNodDatosFirmas is its firmas root element, and Nothing means no
  ''' signatures are held yet.
  ''' </summary>
  Public XmlDocDatosFirma As System.Xml.XmlDocument = Nothing
  Public XmlNodDatosFirmas As System.Xml.XmlNode = Nothing
  Public MensajeError As String = String.Empty
  '---------------------------------------------------------------------------
  Public Sub New(ByVal acom As cComunArea, ByVal aNBTabla As String, ByVal aNBColumnaFichero As String, ByVal aNBColumnaNBFichero As String, ByVal aNBColumnaDatosfirma As String, ByVal aNBColumnaID As String, ByVal aNBColumnaPadreID As String, ByVal aIDValue As String, ByVal aPadreIDValue As String)
    MyBase.New(acom)
    NBTabla = aNBTabla
    NBColumnaFichero = aNBColumnaFichero
    NBColumnaNBFichero = aNBColumnaNBFichero
    NBColumnaDatosfirma = aNBColumnaDatosfirma
    NBColumnaID = aNBColumnaID
    NBColumnaPadreId = aNBColumnaPadreID
    IDValue = aIDValue
    PadreIDValue = aPadreIDValue
  End Sub 'New
  '---------------------------------------------------------------------------
  Public Sub New(ByVal acom As cComunArea, ByVal aNode As System.Xml.XmlNode)
    MyBase.New(acom)
    ' The name test is case-sensitive. A node not named exactly doc leaves every field Nothing,
    ' and its clave then is "++".
    If aNode.Name = RootDocumento Then
      NBTabla = cUtilXML.strAttribute(aNode, AtrNombreTabla, "")
      NBColumnaFichero = cUtilXML.strAttribute(aNode, AtrNombreColumnaFichero, "")
      NBColumnaNBFichero = cUtilXML.strAttribute(aNode, AtrNombreColumnaNombre, "")
      NBColumnaDatosfirma = cUtilXML.strAttribute(aNode, AtrNombreColumnaFirma, "")
      NBColumnaID = cUtilXML.strAttribute(aNode, AtrNombreColumnaId, "")
      ' Only the parent-id column has a non-empty default, padreid.
      NBColumnaPadreId = cUtilXML.strAttribute(aNode, AtrNombreColumnaPadreid, "padreid")
      IDValue = cUtilXML.strAttribute(aNode, AtrIdValue, "")
      PadreIDValue = cUtilXML.strAttribute(aNode, AtrPadreidValue, "")
    End If
  End Sub 'New
  '---------------------------------------------------------------------------
  Public ReadOnly Property clave As String
    Get
      ' Example: table docs, name column nbfich and id 15 give "docs+nbfich+15".
      ' cDatosFirmaXDocumentoS uses this as the collection key to drop duplicate locators.
      Return NBTabla & "+" & NBColumnaNBFichero & "+" & IDValue
    End Get
  End Property
  Public ReadOnly Property Isnull As Boolean
    Get
      ' DLFichero is the byte length read by Load, so a document never loaded, or whose file has
      ' zero length, counts as null.
      Return (DLFichero <= 0)
    End Get
  End Property
  ''' <summary>
  ''' True only when a firma element whose cont equals contrato exactly and whose res is above 0
  ''' exists.
  ''' </summary>
  Public Function Firmado(ByVal contrato As String) As Boolean
    If XmlNodDatosFirmas Is Nothing Then Return False
    If DatosFirmaXContrato(contrato) Is Nothing Then Return False
    Return True
  End Function 'True Sii calculada ya la lista de firmas para un contrato 
  Public Function ListaFirmantes() As Collections.Hashtable
    ' Without signature XML an empty table is returned rather than Nothing.
    If XmlNodDatosFirmas Is Nothing Then Return New Collections.Hashtable
    Dim Retorno_ As New Collections.Hashtable
    For Each Hijo As System.Xml.XmlNode In XmlNodDatosFirmas.ChildNodes
      If Hijo.Name.ToLower.Trim = "firma" Then
        ' Elements with res 0, negative or missing are skipped, so failed attempts never appear as
        ' signers.
        If cUtilXML.IntAttribute(Hijo, "res", 0) > 0 Then
          Dim datosfirmante_ As New cDatosFirmaXContrato
          If datosfirmante_.LoadXNodo(Hijo) Then
            ' When several signed elements share a contract, the first in document order wins;
            ' since ActualizaDatosFirmaContrato appends, that is the oldest one.
            If Not Retorno_.Contains(datosfirmante_.Contrato) Then Retorno_.Add(datosfirmante_.Contrato, datosfirmante_)
          End If
        End If
      End If
    Next Hijo
    Return Retorno_
  End Function
  Public Function DatosFirmaXContrato(ByVal contrato As String) As cDatosFirmaXContrato
    If XmlNodDatosFirmas Is Nothing Then Return Nothing
    For Each Hijo As System.Xml.XmlNode In XmlNodDatosFirmas.ChildNodes
      If Hijo.Name.ToLower.Trim = "firma" Then
        ' Unlike ListaFirmantes, this matches the raw cont text with case and spaces included;
        ' example: a stored cont of Med1 matches "Med1" but not "med1".
        If contrato = cUtilXML.strAttribute(Hijo, "cont", "") Then
          If cUtilXML.IntAttribute(Hijo, "res", 0) > 0 Then
            Dim datosfirmante_ As New cDatosFirmaXContrato
            ' Returns the first matching element, which is the earliest appended one for that
            ' contract.
            If datosfirmante_.LoadXNodo(Hijo) Then Return datosfirmante_
          End If
        End If
      End If
    Next Hijo
    Return Nothing
  End Function 'Datos de la firma de un contrato
  Public ReadOnly Property Con_Firmas As Boolean
    Get
      If XmlNodDatosFirmas Is Nothing Then Return False
      ' Counts every child node, including firma elements with res 0 and any non-firma node, so
      ' True does not mean a successful signature exists.
      Return XmlNodDatosFirmas.ChildNodes.Count > 0
    End Get
  End Property
  '--------------------------------------------------------------------------
  ' Cargamos el nombre del fichero y su dl
  Public Function Load() As Boolean
    ' Only the file's name, its signature XML and its byte length are selected, so the file
    ' content itself is not fetched.
    Dim qry As cQueryGen = BaseDatos.NewQueryGenerator
    qry.Table = NBTabla

    qry.Columnas.Add(New cQueryGen.cExpCol(NBColumnaNBFichero, "NBCOLUMNANBFICHERO"))
    qry.Columnas.Add(New cQueryGen.cExpCol(NBColumnaDatosfirma, "NBCOLUMNADATOSFIRMA"))
    ' DATALENGTH returns the byte length of the file column and is read back under the alias
    ' below.
    Dim fdl As New cQueryGen.cExpFuncion("DATALENGTH", New cQueryGen.cExpCol(NBColumnaFichero))
    fdl.AliasAs = "DLNBCOLUMNAFICHERO"
    qry.Columnas.Add(fdl)

    Dim pId_ As cQueryGen.cParam = Nothing
    ' A numeric IDValue is sent as an integer parameter and anything else as text; example: "15"
    ' goes as Entero 15, "A15" as Alfanumerico.
    If IsNumeric(IDValue) Then
      pId_ = qry.AddParam(New _Comunes.cQueryGen.cParam("PVID", CInt(IDValue), _Comunes.cQueryGen.eTipoDato.Entero))
    Else
      pId_ = qry.AddParam(New _Comunes.cQueryGen.cParam("PVID", IDValue, _Comunes.cQueryGen.eTipoDato.Alfanumerico))
    End If
    qry.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(NBColumnaID, _Comunes.cQueryGen.eTipoCond.ceExpresion, New _Comunes.cQueryGen.cExpParameter(pId_)))
    qry.DbgInfo = DbgInfo("Load")
    qry.DbgTipo = _Comunes.CDebugItem.eTipoCodigo.CodigoSinClasificar


    Dim Sel As cSelect_ = qry.Build_And_Execute_Select
    ' LoadXRow reads only the first row, and Sel is closed after it returns.
    Dim Retorno_ As Boolean = Me.LoadXRow(Sel)
    Sel.Close()
    Return Retorno_
  End Function
  '--------------------------------------------------------------------------
  Public Function LoadXRow(ByRef Sel As _Comunes.cSelect_) As Boolean
    ' No row for IDValue leaves all fields as they were and returns False.
    If Sel.EOF Then Return False

    ' These field names are the aliases set in Load, written in lowercase.
    NombreFichero = Sel.Campo("nbcolumnanbfichero").ToString
    DLFichero = Sel.CampoNum("dlnbcolumnafichero", 0)
    ' Cargamos las firmas
    Dim DatosFirma_ As String = Sel.Campo("nbcolumnadatosfirma").ToString
    ' An empty signature column still counts as success and leaves any signature XML already held
    ' untouched.
    If cUtilCadena.IsNull(DatosFirma_) Then Return True
    Return LoadXmlDatosfirma(DatosFirma_)
  End Function
  '--------------------------------------------------------------------------
  Public Function LoadXmlDatosfirma(ByVal strXmlDatosFirma As String) As Boolean
    XmlDocDatosFirma = New System.Xml.XmlDocument
    ' Clearing the resolver stops the parser from fetching external DTDs or entities named in the
    ' stored text.
    XmlDocDatosFirma.XmlResolver = Nothing
    ' Malformed text makes LoadXml throw out of this call, since neither this method nor LoadXRow
    ' catches it.
    XmlDocDatosFirma.LoadXml(strXmlDatosFirma)
    ' Takes the document's first child, so the text must start with the firmas element itself; a
    ' leading XML declaration or comment would be that first child and fail the name test below.
    XmlNodDatosFirmas = XmlDocDatosFirma.ChildNodes.Item(0)

    ' The root name test ignores case and surrounding spaces. On mismatch both fields are cleared,
    ' so the readers above see no signatures.
    If XmlNodDatosFirmas.Name.ToLower.Trim <> "firmas" Then
      XmlNodDatosFirmas = Nothing
      XmlDocDatosFirma = Nothing
      Return False
    End If
    Return True
  End Function
  '--------------------------------------------------------------------------
  Public Function Datosfirma2strXML() As String
    ' Writes only the locator (table, columns, ids), not the file name, length or signatures. The
    ' attribute names are those the node constructor reads. Escape turns quotes, ampersands and
    ' angle brackets into entities, so values stay inside the single-quoted attributes.
    Dim Retorno_ As New System.Text.StringBuilder("<doc ")
    Retorno_.Append("nbtab='" & System.Security.SecurityElement.Escape(NBTabla) & "' ")
    Retorno_.Append("nbcolf='" & System.Security.SecurityElement.Escape(NBColumnaFichero) & "' ")
    Retorno_.Append("nbcolnf='" & System.Security.SecurityElement.Escape(NBColumnaNBFichero) & "' ")
    Retorno_.Append("nbcoldf='" & System.Security.SecurityElement.Escape(NBColumnaDatosfirma) & "' ")
    Retorno_.Append("nbcolid='" & System.Security.SecurityElement.Escape(NBColumnaID) & "' ")
    Retorno_.Append("nbcolpid='" & System.Security.SecurityElement.Escape(NBColumnaPadreId) & "' ")
    Retorno_.Append("id='" & System.Security.SecurityElement.Escape(IDValue) & "' ")
    Retorno_.Append("pid='" & System.Security.SecurityElement.Escape(PadreIDValue) & "' ")
    Retorno_.Append("/>")
    Return Retorno_.ToString
  End Function
  '----------------------------------------------------------------------------------------
  ' Inserta o actualiza un contrato de firma 
  Public Function ActualizaDatosFirmaContrato(ByVal aContrato As String, ByVal aIdentificador As String, ByVal aNombre As String, ByVal aMensaje As String, ByVal aResultado As Integer) As Boolean
    Try
      ' si no tenemos xml de firmas, lo creamos

      If XmlNodDatosFirmas Is Nothing Then
        ' First signature for a row without XML: an empty firmas root is created, matching what
        ' LoadXmlDatosfirma accepts.
        XmlDocDatosFirma = New System.Xml.XmlDocument
        XmlDocDatosFirma.LoadXml("<firmas></firmas>")
        XmlNodDatosFirmas = XmlDocDatosFirma.ChildNodes.Item(0)
      End If
      ' Insertamos la nueva firma
      Dim NuevoNodo_ As System.Xml.XmlNode = XmlDocDatosFirma.CreateNode(System.Xml.XmlNodeType.Element, "firma", "")
      Dim Atcont_ As System.Xml.XmlAttribute = XmlDocDatosFirma.CreateAttribute("cont")
      Dim Atid_ As System.Xml.XmlAttribute = XmlDocDatosFirma.CreateAttribute("id")
      Dim Atnb_ As System.Xml.XmlAttribute = XmlDocDatosFirma.CreateAttribute("nb")
      Dim Atfch_ As System.Xml.XmlAttribute = XmlDocDatosFirma.CreateAttribute("fch")
      Dim Atmsj_ As System.Xml.XmlAttribute = XmlDocDatosFirma.CreateAttribute("msj")
      Dim Atres_ As System.Xml.XmlAttribute = XmlDocDatosFirma.CreateAttribute("res")
      Atcont_.Value = aContrato
      Atid_.Value = aIdentificador
      Atnb_.Value = aNombre
      ' The time comes from the database, not the local clock, as year, month, day, hour and
      ' minute digits with no separators, twelve characters in all.
      Atfch_.Value = MiCom.BaseDatos.Now.ToString("yyyyMMddHHmm")
      Atmsj_.Value = aMensaje
      Atres_.Value = aResultado.ToString
      NuevoNodo_.Attributes.Append(Atcont_)
      NuevoNodo_.Attributes.Append(Atid_)
      NuevoNodo_.Attributes.Append(Atnb_)
      NuevoNodo_.Attributes.Append(Atfch_)
      NuevoNodo_.Attributes.Append(Atmsj_)
      NuevoNodo_.Attributes.Append(Atres_)
      XmlNodDatosFirmas.AppendChild(NuevoNodo_)
      ' Grabamos la nueva foto de las firmas
      Dim DatosfirmaXstrXml As String = XmlNodDatosFirmas.OuterXml

      Dim Qry As _Comunes.cQueryGen = BaseDatos.NewQueryGenerator
      Qry.Table = NBTabla
      Qry.TipoOperacion = _Comunes.cQueryGen.eTipoOperacion.eUpdate
      ' The column is set by NBColumnaDatosfirma and the row is chosen by NBColumnaID, with the
      ' same integer-or-text rule for IDValue as in Load.
      Qry.Values.Add(New _Comunes.cQueryGen.cParam2Insert("PDF", DatosfirmaXstrXml, _Comunes.cQueryGen.eTipoDato.Alfanumerico, NBColumnaDatosfirma))
      Dim pId_ As cQueryGen.cParam = Nothing
      If IsNumeric(IDValue) Then
        pId_ = Qry.AddParam(New _Comunes.cQueryGen.cParam("PVID", CInt(IDValue), _Comunes.cQueryGen.eTipoDato.Entero))
      Else
        pId_ = Qry.AddParam(New _Comunes.cQueryGen.cParam("PVID", IDValue, _Comunes.cQueryGen.eTipoDato.Alfanumerico))
      End If
      Qry.WhereCondition.Condiciones.Add(New _Comunes.cQueryGen.cCond(NBColumnaID, _Comunes.cQueryGen.eTipoCond.ceExpresion, New _Comunes.cQueryGen.cExpParameter(pId_)))
      Qry.DbgTipo = _Comunes.CDebugItem.eTipoCodigo.CodigoSinClasificar
      Qry.DbgInfo = DbgInfo("ActualizaDatosFirmaContrato")
      Qry.Build_And_Execute_Update()

      Return True
    Catch ex As Exception
      ' On any error TrataError records it and False is returned. The element already appended in
      ' memory stays in XmlNodDatosFirmas, so later reads on this object include a signature that
      ' may not have been stored.
      TrataError(ex, "ActualizaDatosFirmaContrato")
      Return False
    End Try
  End Function 'Actualiza DatosFirma de un contrato
  '----------------------------------------------------------------------------------------
End Class
'==============================================================================================================
'==============================================================================================================
<Serializable()>
Public Class cDatosFirmaXDocumentoS
  Inherits cClaseBaseConCCom
  ''' <summary>
  ''' Items are cDatosFirmaXDocumento objects keyed by clave, and Datosfirma2strXML casts every item
  ''' to that type.
  ''' </summary>
  Public ColeccionDeDocumentos As Microsoft.VisualBasic.Collection
  '--------------------------------------------------------------------
  Public Sub New(ByVal aCom As cComunArea, ByVal aColeccionDeDocumentos As Microsoft.VisualBasic.Collection)
    MyBase.New(aCom)
    ' The caller's collection object itself is kept, so later changes the caller makes to it show
    ' here.
    ColeccionDeDocumentos = aColeccionDeDocumentos
  End Sub 'New
  '--------------------------------------------------------------------
  Public Sub New(ByVal acom As cComunArea, ByVal aColeccionDeDocumentos As String)
    MyBase.New(acom)
    ColeccionDeDocumentos = New Microsoft.VisualBasic.Collection()
    Dim xmlDoc As New System.Xml.XmlDocument
    ' External DTDs and entities are not resolved.
    xmlDoc.XmlResolver = Nothing
    xmlDoc.LoadXml(aColeccionDeDocumentos)
    Dim xmlRootNode As System.Xml.XmlNode = xmlDoc.ChildNodes.Item(0)
    ' A root not named docs, ignoring case, yields an empty collection rather than an error.
    If xmlRootNode.Name.ToLower.Trim = "docs" Then
      For Each Nodo As System.Xml.XmlNode In xmlRootNode.ChildNodes
        ' Every child becomes a document whatever its name. Children not named doc become empty
        ' locators with clave "++", and only the first of those is kept.
        Dim UnDocumento As New cDatosFirmaXDocumento(acom, Nodo)
        ' Duplicates by clave are dropped, and the first one wins.
        If Not ColeccionDeDocumentos.Contains(UnDocumento.clave) Then ColeccionDeDocumentos.Add(UnDocumento, UnDocumento.clave)
      Next Nodo
    End If
  End Sub 'New
  '--------------------------------------------------------------------------
  Public Function Datosfirma2strXML() As String
    ' Without a collection an empty string is returned, not an empty docs element. Otherwise the
    ' output is the text the string constructor reads back.
    If ColeccionDeDocumentos Is Nothing Then Return String.Empty
    Dim Retorno_ As New System.Text.StringBuilder("<docs>")
    For Each Documento As cDatosFirmaXDocumento In ColeccionDeDocumentos
      Retorno_.Append(Documento.Datosfirma2strXML)
    Next Documento
    Retorno_.Append("</docs>")
    Return Retorno_.ToString
  End Function ' <docs>...</docs>
  '--------------------------------------------------------------------------
  Public ReadOnly Property Count As Integer
    Get
      ' ColeccionDeDocumentos must not be Nothing here, unlike in Datosfirma2strXML.
      Return ColeccionDeDocumentos.Count
    End Get
  End Property
  '------------------------------------------------------------------------------
  Public Function GetDatosFirmaXIndice(ByVal i As Integer) As cDatosFirmaXDocumento
    ' Collection positions start at 1, so valid i runs from 1 to Count. An Integer argument
    ' selects by position, not by clave.
    Return ColeccionDeDocumentos(i)
  End Function  'Recuperamos el objeto con su indice
  '------------------------------------------------------------------------------
End Class
