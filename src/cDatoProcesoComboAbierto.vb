' Holds an open combo value that is either an Id or a text entered by the user, and converts it to
' and from a small XML fragment. The ObjValor setter sends ordinary values to pCargarXML.
' pCargarXML reads the first SelectorAbierto element: a non-empty Id becomes the value, and an
' empty Id stores CLAVEPARAVALORESTABLECIDO with the text kept in ValorEstablecido. ConstruirXML
' rebuilds the same fragment from pHayUnValorEstablecido. The SQL, XML and JavaScript outputs all
' emit that fragment, or a NULL or empty form when there is no value.
Imports System.Xml
Imports _Comunes

<Serializable()> _
Public Class cDatoProcesoComboAbierto
    Inherits cDatoProcesoCombo

    ''' <summary>
    ''' Element and attribute names of the fragment, shared by pCargarXML and ConstruirXML so that
    ''' reading and writing match.
    ''' </summary>
    Protected Const PROPERTY_ID As String = "Id"
    Protected Const PROPERTY_CADENA As String = "Cadena"
    Protected Const TAG_SELECTOR As String = "SelectorAbierto"

    ''' <summary>
    ''' Stored in pObjValor in place of an Id whenever the value is user text; an empty Id attribute
    ''' maps to it on reading and back on writing.
    ''' </summary>
    Public Const CLAVEPARAVALORESTABLECIDO As String = "-*-"

    ''' <summary>
    ''' Set only when a SelectorAbierto element is found; any other input leaves the previous
    ''' fragment here.
    ''' </summary>
    Public XmlCampoAbierto As String = String.Empty 'xml asociado a este campo

    Protected pHayUnValorEstablecido As Boolean = False 'para permitir valores de usuario
    Protected pValorEstablecido As String = String.Empty 'valor establecido por el usuario o un nombre

    Public Sub New(ByRef Com As cComunArea, ByVal aTipo As eTipoCampoformulario)
        MyBase.New(Com, aTipo)
    End Sub

    Public ReadOnly Property HayUnValorEstablecido() As Boolean
        Get
            Return pHayUnValorEstablecido
        End Get
    End Property

    Public Property ValorEstablecido() As String
        Get
            Return pValorEstablecido
        End Get
        Set(ByVal Value As String)
            ' Null or empty input clears both the text and the flag, but pCargarXML may set the
            ' flag again right after calling this setter.
            If Not Value Is Nothing And cUtilCadena.IsNotNull(Value) Then
                pHayUnValorEstablecido = True
                pValorEstablecido = Value
            Else
                pValorEstablecido = String.Empty
                pHayUnValorEstablecido = False
            End If
        End Set
    End Property

    Public Overrides Property ObjValor() As Object
        Get
            Return pObjValor
        End Get
        Set(ByVal value As Object)
            Try
                'Comprobar si ha cambiado el valor
                If pObj2Compare(value) <> pObj2Compare(pObjValor) Then Marcar_HaCambiado()

                If value Is DBNull.Value Or value Is Nothing Then
                    pObjValor = Nothing
                ElseIf value.ToString = CLAVEPARAVALORESTABLECIDO Then
                    pObjValor = CLAVEPARAVALORESTABLECIDO
                    ValorEstablecido = "[Establecer Valor]"
                    pHayUnValorEstablecido = True
                Else
                    ' Every other value goes through pCargarXML, which accepts both XML fragments
                    ' and bare Ids.
                    pCargarXML(value)
                End If
            Catch ex As Exception
                TrataError(ex, "[SET]Objvalor")
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Example: &lt;SelectorAbierto Id="" Cadena="Otro"/&gt; gives pObjValor =
    ''' CLAVEPARAVALORESTABLECIDO and ValorEstablecido = "Otro", while &lt;SelectorAbierto
    ''' Id="7"/&gt; gives pObjValor = "7" with no user text.
    ''' </summary>
    Protected Sub pCargarXML(ByVal TxtXML As String)
        Dim MiDocXML As New XmlDocument
        Dim NL As XmlNodeList
        Dim Encontrado As Boolean
        Dim IdValor As XmlAttribute
        Dim cadenaValor As XmlAttribute
        Try
            Try
                MiDocXML.LoadXml(TxtXML)
            Catch exLoadXML As Exception
                pObjValor = TxtXML
                ValorEstablecido = String.Empty
                pHayUnValorEstablecido = False
                Exit Sub
            End Try
            NL = MiDocXML.GetElementsByTagName(TAG_SELECTOR)
            Encontrado = False
            ' Only the first SelectorAbierto element is read.
            If NL.Count > 0 Then
                IdValor = NL(0).Attributes(PROPERTY_ID)
                XmlCampoAbierto = TxtXML
                If Not IdValor Is Nothing Then
                    If cUtilCadena.IsNull(IdValor.Value) Then
                        pObjValor = CLAVEPARAVALORESTABLECIDO
                        cadenaValor = NL(0).Attributes(PROPERTY_CADENA)
                        If Not cadenaValor Is Nothing Then
                            ValorEstablecido = cadenaValor.Value
                        Else
                            ValorEstablecido = String.Empty
                        End If
                        ' The flag is set after the assignment because the ValorEstablecido setter
                        ' clears it when Cadena is missing or empty, and an empty Id still means a
                        ' user value.
                        pHayUnValorEstablecido = True
                    Else
                        pObjValor = IdValor.Value
                        ValorEstablecido = String.Empty
                        pHayUnValorEstablecido = False
                    End If
                    Encontrado = True
                End If
            End If
            ' Well-formed XML with no SelectorAbierto element, or one without an Id attribute,
            ' empties the field.
            If Not Encontrado Then
                pObjValor = Nothing
                ValorEstablecido = String.Empty
                pHayUnValorEstablecido = False
            End If

        Catch ex As Exception
            TrataError(ex, "pCargarXML")
        End Try
    End Sub
    ''' <summary>
    ''' Does the reverse of pCargarXML. A user value is written with an empty Id and its text in
    ''' Cadena; any other value gets the object's ToString as Id and an empty Cadena. Returns an
    ''' empty string if building fails.
    ''' </summary>
    Protected Function ConstruirXML() As String
        Dim Xml As New XmlDocument
        Dim Nodo As XmlElement
        Try
            Nodo = Xml.CreateElement(TAG_SELECTOR)
            ' Giving the element content makes OuterXml write separate opening and closing tags
            ' instead of a self-closed element.
            Nodo.InnerText = " "
            If pHayUnValorEstablecido Then
                Nodo.SetAttribute(PROPERTY_ID, String.Empty)
                Nodo.SetAttribute(PROPERTY_CADENA, ValorEstablecido)
            Else
                Nodo.SetAttribute(PROPERTY_ID, ToString)
                Nodo.SetAttribute(PROPERTY_CADENA, String.Empty)
            End If
            ConstruirXML = Nodo.OuterXml
        Catch ex As Exception
            TrataError(ex, "ConstruirXML")
            ConstruirXML = String.Empty
        End Try
    End Function
    Default Public Overrides ReadOnly Property SQlQueryParam2Insert(ByVal NbColumn As String) As cQueryGen.cParam2Insert
        Get
            If ObjValor Is DBNull.Value Or ObjValor Is Nothing Then
                SQlQueryParam2Insert = New cQueryGen.cParam2Insert_Expr(New cQueryGen.cExpNull, NbColumn)
            Else
                SQlQueryParam2Insert = New cQueryGen.cParam2Insert(String.Empty, ConstruirXML.Trim, cQueryGen.eTipoDato.Xml, NbColumn)
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property SQlValue(ByVal Modo As cDatoProceso.eModoSqlValue) As String
        Get
            If ObjValor Is DBNull.Value Or ObjValor Is Nothing Then
                SQlValue = "NULL"
            Else
                ' Single quotes are doubled so the fragment stays one quoted SQL literal; for
                ' example, Cadena l'eau becomes l''eau.
                SQlValue = "'" & ConstruirXML.Trim.Replace("'", "''") & "'"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property XMLValue() As String
        Get
            If ObjValor Is DBNull.Value Or ObjValor Is Nothing Then
                XMLValue = String.Empty
            Else
                XMLValue = ConstruirXML.Trim
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property pObj2JSvalue As Object
        Get
            If ObjValor Is DBNull.Value Or ObjValor Is Nothing Then
                pObj2JSvalue = Nothing
            Else
                pObj2JSvalue = ConstruirXML.Trim
            End If
        End Get
    End Property
End Class
