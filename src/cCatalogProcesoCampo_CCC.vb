' Two process field kinds for bank account numbers. cCatalogProcesoCampo_CCC validates input with
' cCCC and stores its string form. cCatalogProcesoCampo_CCCCorto accepts numeric text of up to 10
' characters and left-pads it with zeros to 10. In both, ValidarParaCampo decides validity,
' ModificarDato stores edited values, and CargarDatoXXML__ reads the valor attribute of a campo
' XML node. Null or empty input clears the stored value and counts as success.
Imports _Comunes
Imports _Comunes.cUtilCadena
Imports System.Xml
<Serializable()> _
Public Class cCatalogProcesoCampo_CCC
    Inherits cCatalogProcesoCampo
#Region "Construir"

    Sub New(ByRef Com As cComunArea, ByVal MarcarErrores As Boolean)
        MyBase.New(Com, MarcarErrores)
    End Sub

#End Region

   
    Public Overrides ReadOnly Property AjaxJSFunction As String
        Get
            ' Name of the client-side JavaScript function that sets this control.
            Return ("set_cControlCampoCCC")
        End Get
    End Property
    Public Overrides Function ModificarDato(ByVal OjbValue As Object, ByRef MensajeError As String) As Boolean
        Try

            If cUtilCadena.IsNull(OjbValue) Then
                Me.MiDatoProceso.ObjValor = Nothing
                Return True
            Else
                ' The stored text is what cCCC.ToString produces, not the raw input.
                Dim w As cCCC = New cCCC(OjbValue)
                If w.EsValido Then
                    Me.MiDatoProceso.ObjValor = w.ToString()
                    Return True
                End If
            End If
            ' An invalid account returns False and leaves MensajeError unchanged, unlike
            ' ValidarParaCampo.
            Return False
        Catch ex As Exception
            ' After an exception the function falls through and returns the default, False.
            Me.TrataError(ex, "ModificarDato(" & Me.Nombre & ")", "", False)
        End Try
    End Function
    Public Overrides Function ValidarParaCampo(ByVal OjbValue As Object, ByRef MensajeError As String) As Boolean
        ' Nothing and empty values are valid, so the field may stay blank.
        If OjbValue Is Nothing Then
            Return True
        ElseIf cUtilCadena.IsNull((OjbValue.ToString)) Then
            Return True
        Else
            Dim w As cCCC = New cCCC(OjbValue)
            If w.EsValido Then Return True
            MensajeError = Me.MiCom.GetWord("¬No es un numero de cuenta válido", Nothing)
            Return False
        End If

    End Function

    Public Overrides Sub CargarDatoXXML__(aXmlCampo As XmlNode)
        If aXmlCampo Is Nothing Then Exit Sub
        ' Only elements named campo are read; any other node is ignored silently.
        If aXmlCampo.Name <> "campo" Then Exit Sub
        Try
            Dim xAtrValor = aXmlCampo.Attributes.Item("valor")
            ' A missing valor attribute clears the stored value.
            If xAtrValor Is Nothing Then
                Me.MiDatoProceso.ObjValor = Nothing
            Else
                ' Any validation message goes to UltimoError, and an invalid value keeps the
                ' previous value. A valid value is converted by StrXMLAjaxValue2CorrectObject, not
                ' normalised through cCCC.
                If Me.ValidarParaCampo(xAtrValor.Value, Me.UltimoError) Then
                    Me.MiDatoProceso.ObjValor = Me.MiDatoProceso.StrXMLAjaxValue2CorrectObject(xAtrValor.Value)
                End If
            End If
        Catch ex As Exception
            Me.TrataError(ex, "CargarDatoXXML__(" & Me.Nombre & ")", "", False)
        End Try
    End Sub
End Class

<Serializable()> _
Public Class cCatalogProcesoCampo_CCCCorto
    Inherits cCatalogProcesoCampo
#Region "Construir"

    Sub New(ByRef Com As cComunArea, ByVal MarcarErrores As Boolean)
        MyBase.New(Com, MarcarErrores)
    End Sub

#End Region
    Public Overrides ReadOnly Property AjaxJSFunction As String
        Get
            Return ("set_cControlCampoCCCCorto")
        End Get
    End Property
    
   

    Public Overrides Function ModificarDato(ByVal OjbValue As Object, ByRef MensajeError As String) As Boolean
        Try
            ' Nothing clears the value before ToString is called on it.
            If OjbValue = Nothing Then
                Me.MiDatoProceso.ObjValor = Nothing
                Return True
            End If
            Dim sValor = OjbValue.ToString
            If cUtilCadena.IsNull(sValor) Then
                Me.MiDatoProceso.ObjValor = Nothing
                Return True
            End If
            If Me.ValidarParaCampo(sValor, MensajeError) Then
                ' ValidarParaCampo has ensured at most 10 characters, so the Substring length is
                ' not negative. For example, "1234" gives "000000" & "1234" = "0000001234".
                Me.MiDatoProceso.ObjValor = ("0000000000").Substring(0, 10 - sValor.Length) & sValor
                Return True
            End If
            Return False
        Catch ex As Exception
            Me.TrataError(ex, "ModificarDato(" & Me.Nombre & ")", "", False)
        End Try
    End Function
    Public Overrides Function ValidarParaCampo(ByVal OjbValue As Object, ByRef MensajeError As String) As Boolean
        If OjbValue Is Nothing Then
            Return True
        Else
            Dim sValor As String = OjbValue.ToString
            If cUtilCadena.IsNull(OjbValue.ToString) Then
                Return True
            ElseIf Not IsNumeric(sValor) Then
                MensajeError = Me.MiCom.GetWord("¬No es un numero de cuenta válido", Nothing)
                Return False
            ElseIf sValor.Length > 10 Then
                MensajeError = Me.MiCom.GetWord("¬Es demasiado largo (Máximo 10 caracteres)", Nothing)
                Return False
            Else
                Return True
            End If
        End If

    End Function

    Public Overrides Sub CargarDatoXXML__(aXmlCampo As XmlNode)
        If aXmlCampo Is Nothing Then Exit Sub
        If aXmlCampo.Name <> "campo" Then Exit Sub
        Try
            Dim xAtrValor = aXmlCampo.Attributes.Item("valor")
            If xAtrValor Is Nothing Then
                Me.MiDatoProceso.ObjValor = Nothing
            Else
                ' An empty valor clears the value here before validation, so the padding below
                ' never sees empty text.
                If cUtilCadena.IsNull(xAtrValor.Value) Then
                    Me.MiDatoProceso.ObjValor = Nothing
                ElseIf Me.ValidarParaCampo(xAtrValor.Value, Me.UltimoError) Then
                    ' Same zero-padding as ModificarDato. Any validation message goes to
                    ' UltimoError, and an invalid value keeps the previous value.
                    Me.MiDatoProceso.ObjValor = ("0000000000").Substring(0, 10 - xAtrValor.Value.Length) & xAtrValor.Value
                End If
            End If
        Catch ex As Exception
            Me.TrataError(ex, "CargarDatoXXML__(" & Me.Nombre & ")", "", False)
        End Try
    End Sub
End Class
