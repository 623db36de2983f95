''' <summary>
''' Embeds another form inside a container form as a subform. The onload calculation supplies the
''' inner form's name, record id, parent id and an SL flag. The embedded form is built lazily: it is
''' built on first access, and again whenever the calculation result no longer matches the cached
''' form. After each attempt the name, id and parent id of the cached form are copied into protected
''' fields, or cleared when no form is loaded. The designer property list is cut down to what a
''' subform uses, and the onload calculation gets help text describing its expected SELECT.
''' </summary>
<Serializable>
Public Class cCatalogFormularioElementoDiseno_SubFormulario
  Inherits cCatalogFormularioElementoDiseno

  ''' <summary>
  ''' Cached embedded form. Nothing means it has not been loaded yet or the last load failed, so
  ''' every read of FormularioIncrustado tries the load again.
  ''' </summary>
  Protected pFormularioIncrustado As cCatalogFormulario = Nothing
  ''' <summary>
  ''' These three fields mirror the form most recently applied by pActualizarDatosUltimoFormulario
  ''' and are emptied when there is none.
  ''' </summary>
  Protected pNbform As String = String.Empty
  Protected pIdValue As String = String.Empty
  ''' <summary>
  ''' Copied from the calculation result only when a form loads successfully.
  ''' </summary>
  Public SLValue As Boolean = False
  Protected pPadreIdValue As String = String.Empty

  Public Sub New(ByVal aCom As cComunArea)
    MyBase.New(aCom)
  End Sub

  Public ReadOnly Property CalculoSubformulario() As cCalculo_ParaDefinirUnSubformulario
    Get
      ' The onload calculation of this element is expected to be of the subform type; CType raises
      ' an exception if it is not.
      Return CType(Calculo_Onload, cCalculo_ParaDefinirUnSubformulario)
    End Get
  End Property

  Public Overrides ReadOnly Property SoportoCalculo_Asincrono As Boolean
    Get
      Return False
    End Get
  End Property

  Public ReadOnly Property IsNull() As Boolean
    Get
      ' Reads go through FormularioIncrustado, so checking IsNull can itself trigger a load
      ' attempt.
      Return FormularioIncrustado Is Nothing
    End Get
  End Property

  Public ReadOnly Property FormularioIncrustado() As cCatalogFormulario
    Get
      ' Lazy load on first access; whether anything changed is not needed here, so the flag is
      ' thrown away.
      If pFormularioIncrustado Is Nothing Then
        Dim b As Boolean = False
        ActualizaFormularioIncrustado(b)
      End If
      Return pFormularioIncrustado
    End Get
  End Property

  ''' <summary>
  ''' Returns Nothing and leaves the cache untouched when there is no onload calculation or no
  ''' result. HaCambiado is set to True only when a rebuild is attempted, even one that fails, and
  ''' is otherwise left as the caller passed it.
  ''' </summary>
  Public Function ActualizaFormularioIncrustado(Optional ByRef HaCambiado As Boolean = False) As cCatalogFormulario
    Try
      If Calculo_Onload Is Nothing Then Return Nothing
      If Calculo_Onload.Resultado Is Nothing Then Return Nothing

      ' HaCambiadoElformulario already returns True when the cache is empty; VB's Or evaluates
      ' both sides either way.
      If HaCambiadoElformulario Or pFormularioIncrustado Is Nothing Then
        pFormularioIncrustado = New cCatalogFormulario(MiCom)
        HaCambiado = True
        ' The form is looked up by the calculated name in the container's XML schema. If that
        ' lookup fails, the cache goes back to Nothing so the next access retries.
        If pFormularioIncrustado.LoadXNombre(Me.CalculoSubformulario.ResultadoCtypeSubformulario.NbFormulario, Me.MiFormularioContenedor.MiEsquemaXML, False, False, String.Empty, String.Empty, True) Then

          ' The ids are stored before loading, and HaCambiadoElformulario compares against them
          ' later; they must equal the calculation values, or every access would trigger a
          ' rebuild.
          pFormularioIncrustado.IdRegistroDatos = Me.CalculoSubformulario.ResultadoCtypeSubformulario.IdValue
          pFormularioIncrustado.IdRegistroDatosPadre = Me.CalculoSubformulario.ResultadoCtypeSubformulario.PadreIDValue
          Me.SLValue = Me.CalculoSubformulario.ResultadoCtypeSubformulario.SLValue

          ' Structure is loaded before the data for the calculated record id, and the
          ' back-reference to this element is set last.
          pFormularioIncrustado.CargarEstructuraFormulario(False, Nothing)
          pFormularioIncrustado.CargarDatosDelformularioXId(Me.CalculoSubformulario.ResultadoCtypeSubformulario.IdValue, False, False, False)
          pFormularioIncrustado.ElementoDisenioContenedor = Me
        Else
          pFormularioIncrustado = Nothing
        End If
      End If
      ' SLValue, taken from the calculation when the form is loaded, is reset when none is.
      pActualizarDatosUltimoFormulario(pFormularioIncrustado)


      Return pFormularioIncrustado
    Catch ex As Exception
      ' On any exception the cache and the last-form fields are cleared before the error is
      ' reported.
      pFormularioIncrustado = Nothing
      pActualizarDatosUltimoFormulario(pFormularioIncrustado)
      TrataError(ex, "ActualizaFormularioIncrustado")
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' True when nothing is cached. Otherwise the form name is compared trimmed and
  ''' case-insensitively, and the record id and parent id exactly. Example: cached "Clientes "
  ''' against a calculated "clientes" with the same ids gives False; record id "5" against "6" gives
  ''' True.
  ''' </summary>
  Public ReadOnly Property HaCambiadoElformulario() As Boolean
    Get
      Dim tab As String = IdFormularioTab

      If pFormularioIncrustado Is Nothing Then Return True

      Return pFormularioIncrustado.Nombre.ToLower.Trim <> Me.CalculoSubformulario.ResultadoCtypeSubformulario.NbFormulario.Trim.ToLower Or
      pFormularioIncrustado.IdRegistroDatos <> Me.CalculoSubformulario.ResultadoCtypeSubformulario.IdValue Or pFormularioIncrustado.IdRegistroDatosPadre <> Me.CalculoSubformulario.ResultadoCtypeSubformulario.PadreIDValue

    End Get
  End Property

  ''' <summary>
  ''' Copies the applied form's name, record id and parent id into the tracking fields, or resets
  ''' them and SLValue when aF is Nothing.
  ''' </summary>
  Protected Sub pActualizarDatosUltimoFormulario(ByVal aF As cCatalogFormulario)
    If aF Is Nothing Then
      pNbform = String.Empty
      pIdValue = String.Empty
      pPadreIdValue = String.Empty
      Me.SLValue = False
    Else
      pNbform = aF.Nombre
      pIdValue = aF.IdRegistroDatos
      pPadreIdValue = aF.IdRegistroDatosPadre
    End If
  End Sub

  ''' <summary>
  ''' Help text for the onload calculation: form name, then optional record id, SL/W flag and parent
  ''' id, in that order.
  ''' </summary>
  Private Const HELP_ONLOAD As String = "SELECT 'Nombre Formulario' [, &lt;Id formulario&gt;] [, 'SL/W'] [, &lt;PadreId&gt]"

  Public Overrides ReadOnly Property Todas_Las_Propiedades_Posibles() As cListaDePropiedades
    Get
      ' Starts from the base element's list and removes properties a subform element does not use:
      ' wait screen, touch, confirm message, click/hover/validate calculations, data and title.
      Dim lst As cListaDePropiedades = MyBase.Todas_Las_Propiedades_Posibles

      lst.Remove("waitscreen")
      lst.Remove("touch")
      lst.Remove("CFDED_MSJCONFIRM")
      lst.Remove("CFDED_CALC_CLICK")
      lst.Remove("CFDED_CALC_HOVER")
      lst.Remove("CFDED_CALC_VALIDATE")
      lst.Remove("CFDED_DATOS")
      lst.Remove("CFDED_TITULO")

      If Calculo_Onload IsNot Nothing Then
        ' Assumes the list contains CFDED_CALC_LOAD as a cPropiedad_Calculo.
        CType(lst.Item("CFDED_CALC_LOAD"), cPropiedad_Calculo).MsjAyuda = HELP_ONLOAD
      End If

      Return lst

    End Get
  End Property

  Protected Overrides Function GetApropiateClon() As cCatalogFormularioElementoDiseno
    ' Supplies an empty instance of this same subtype, on the same MiCom, for cloning.
    Return New cCatalogFormularioElementoDiseno_SubFormulario(MiCom)
  End Function

End Class
