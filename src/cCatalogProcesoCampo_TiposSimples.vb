''' <summary>
''' Simple process field kinds. Hora, Lista and Web only pass their constructor arguments to their
''' base classes. NumeroDecimal formats its value with group separators and its configured decimals,
''' in a culture chosen by configuration. NumeroEntero reuses it with no decimals and drops the
''' decimal properties. Texto fills its designer property list from its current settings,
''' differently for short and long text and for responsive forms.
''' </summary>
<Serializable>
Public Class cCatalogProcesoCampo_Hora
    Inherits cCatalogProcesoCampo_FechaBase
#Region "Construcion"
    Sub New(ByVal aCom As cComunArea, ByVal MarcarErrores As Boolean)
        MyBase.New(aCom, MarcarErrores)
    End Sub
#End Region
End Class
<Serializable>
Public Class cCatalogProcesoCampo_Lista
    Inherits cCatalogProcesoCampo

#Region "Construcion"
    Sub New(ByVal aCom As cComunArea, ByVal MarcarErrores As Boolean)
        MyBase.New(aCom, MarcarErrores)
    End Sub
#End Region

End Class
<Serializable>
Public Class cCatalogProcesoCampo_NumeroEntero
    Inherits cCatalogProcesoCampo_NumeroDecimal

#Region "Construcion"
    Sub New(ByVal aCom As cComunArea, ByVal MarcarErrores As Boolean)
        MyBase.New(aCom, MarcarErrores)
    End Sub
#End Region
    Public Overrides ReadOnly Property AjaxJSValue As String
        Get
            ' An empty value displays as empty text.
            If MiDatoProceso.IsNull Then Return String.Empty
            If IsNumeric(MiDatoProceso.ObjValor) Then
                ' CLng rounds half to even, so 2.5 shows as "2" and 3.5 as "4". N0 here uses the
                ' current thread culture, unlike the decimal base, which picks its culture
                ' explicitly.
                Return CLng(MiDatoProceso.ObjValor).ToString("N0")
            Else
                ' A non-numeric stored value falls back to the data object's own ToString.
                Return MiDatoProceso.ToString
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property Todas_las_propiedades_posibles() As cListaDePropiedades
        Get
            Dim x = MyBase.Todas_las_propiedades_posibles
            ' The decimal settings do not apply to integers, so they are taken out after the base
            ' has filled SUBTIPO_SIZE_DEC.
            x.Remove("bigdecimal")
            x.Remove("SUBTIPO_SIZE_DEC")
            Return x
        End Get
    End Property
End Class
<Serializable>
Public Class cCatalogProcesoCampo_NumeroDecimal
    Inherits cCatalogProcesoCampo
    ''' <summary>
    ''' Zero or negative decimals give an empty suffix, so the format is plain "N" and uses the
    ''' culture's default digit count.
    ''' </summary>
    Protected ReadOnly Property pAuxStrDecimales() As String
        Get
            If pDecimales > 0 Then
                Return pDecimales.ToString
            End If
            Return String.Empty
        End Get
    End Property
#Region "Construcion"
    Sub New(ByVal aCom As cComunArea, ByVal MarcarErrores As Boolean)
        MyBase.New(aCom, MarcarErrores)
    End Sub
#End Region
    Public Overrides ReadOnly Property AjaxJSValue As String
        Get
            If MiDatoProceso.IsNull Then Return String.Empty
            If IsNumeric(MiDatoProceso.ObjValor) Then
                If MiCom.Habilitado("CONFIG_CULTURA") Then
                    ' With pDecimales 3 and an es-ES culture, 1234.5 shows as "1.234,500".
                    Return CDbl(MiDatoProceso.ObjValor).ToString("N" & pAuxStrDecimales, MiCom.Cultura)
                Else
                    ' Without CONFIG_CULTURA the culture is always es-ES, whatever MiCom.Cultura
                    ' holds.
                    Return CDbl(MiDatoProceso.ObjValor).ToString("N" & pAuxStrDecimales, (New System.Globalization.CultureInfo("es-Es")))
                End If
            Else
                Return MiDatoProceso.ToString
            End If
        End Get
    End Property


    Public Overrides ReadOnly Property Todas_las_propiedades_posibles() As cListaDePropiedades
        Get
            Dim apropiedades = MyBase.Todas_las_propiedades_posibles
            ' The current decimals are written into the property so the designer shows the value
            ' in use.
            apropiedades.Item("SUBTIPO_SIZE_DEC").ValorReal = pDecimales
            Return apropiedades
        End Get
    End Property

End Class
<Serializable>
Public Class cCatalogProcesoCampo_Texto
    Inherits cCatalogProcesoCampo

#Region "Construcion"
    Sub New(ByVal aCom As cComunArea, ByVal MarcarErrores As Boolean)
        MyBase.New(aCom, MarcarErrores)
    End Sub
#End Region

    Public Overrides ReadOnly Property Todas_las_propiedades_posibles() As cListaDePropiedades
        Get
            Dim apropiedades = MyBase.Todas_las_propiedades_posibles
            With apropiedades
                Select Case Tipo.TipoCampo
                    Case eTipoCampoformulario.Texto
                        ' The password flag is stored as 1 or 0.
                        .Item("SUBTIPO_PASSWORD").ValorReal = IIf(Me.pPassword, 1, 0)
                    Case eTipoCampoformulario.TextoLargo
                        ' Long text drops the autocomplete group and the password property. The
                        ' size is set again after the Select for every kind, so the Nothing below
                        ' does not remain.
                        .RemoveGroup("¬Campos autocomplete")
                        .Item("SUBTIPO_SIZE").ValorReal = Nothing
                        .Remove("SUBTIPO_PASSWORD")
                End Select
                .Item("SUBTIPO_SIZE").ValorReal = Me.pLongitudEnCaracteres
                ' Responsive forms drop the expandable-textbox properties. Other forms receive the
                ' current flag as 1 or 0 along with its width and height.
                If Me.MiFormulario.PA_Responsive Then
                    .Remove("SUBTIPO1_TEXTBOXEXPANDIBLE")
                    .Remove("SUBTIPO1_TEXTBOXEXPANDIBLE_ANCHO")
                    .Remove("SUBTIPO1_TEXTBOXEXPANDIBLE_ALTO")
                Else
                    .Item("SUBTIPO1_TEXTBOXEXPANDIBLE").ValorReal = IIf(Me.TextBoxEXpandible, 1, 0)
                    .Item("SUBTIPO1_TEXTBOXEXPANDIBLE_ANCHO").ValorReal = Me.TextBoxEXpandibleAncho
                    .Item("SUBTIPO1_TEXTBOXEXPANDIBLE_ALTO").ValorReal = Me.TextBoxEXpandibleAlto
                End If
            End With
            Return apropiedades
        End Get
    End Property

End Class
<Serializable>
Public Class cCatalogProcesoCampo_Web
    Inherits cCatalogProcesoCampo_Texto
#Region "Construcion"
    Sub New(ByVal aCom As cComunArea, ByVal MarcarErrores As Boolean)
        MyBase.New(aCom, MarcarErrores)

    End Sub
#End Region

End Class
